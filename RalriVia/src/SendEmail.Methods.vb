Imports DorleTra


Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Collections.Generic
Imports System.IO


Partial Public Class SendEmail

    ''' <summary>
    ''' Sends an e-mail message to the recipient specified in the MsgTo argument.
    ''' The recipient may or may not have optionally been provided for this object
    ''' for the MsgTo property.  If more than one recipient is required, then MsgTo
    ''' property should be replaced with the names of the recipients, separated by
    ''' either a semi-colon (;) or a comma.
    ''' </summary>
    ''' <param name="ErrorMessage"></param>
    ''' <param name="MsgText"></param>
    ''' <param name="MsgTo">The destination e-mail address(es).  If more than one e-mail address is provided, the addresses
    ''' can separated by semi-colon(;) or comma</param>
    ''' <param name="MsgToName">Optional parameter for specifying the name of the message recipient(s) to be associated
    ''' with the e-mail address.  If more than one recipient name is provided,
    ''' the list is separated with a semicolon.</param>
    ''' <param name="MsgSubject"></param>
    ''' <param name="MsgFrom"></param>
    ''' <param name="MsgFromName">Optional parameter for specifying the name of the sender
    ''' to be associated with the e-mail address.</param>
    ''' <param name="MsgReplyTo">The message recipient will see this e-mail address as the sender of the email. This is an optional
    ''' parameter.  If not provided, then the names of the ReplyTo will be taken
    ''' from the MsgFrom</param>
    ''' <param name="SMTPServer"></param>
    ''' <param name="Register1">Optional value to be provided for mail servers that require registration</param>
    ''' <param name="Register2">Optional value to be provided for mail servers that require registration</param>
    ''' <param name="SMTPPort">Defaults to 25</param>
    ''' <param name="MsgBCC">indicates additional recipients that should receive a Blind Carbon Copy
    ''' of the email message. Multiple e-mail addresses can be separated by a
    ''' semi-colon (;) of a comma.</param>
    ''' <param name="NumMsgsSent"></param>
    ''' <returns></returns>
    ''' <remarks>MsgFrom and MsgTo are required for this function to send the e-mail message.
    ''' <para>Returns True if message was successfully sent.</para>
    ''' </remarks>
    Public Function SendEmail(ByRef ErrorMessage As String, _
                Optional ByVal MsgText As String = Nothing, _
                Optional ByVal MsgTo As String = Nothing, _
                Optional ByVal MsgToName As String = Nothing, _
                Optional ByVal MsgSubject As String = Nothing, _
                Optional ByVal MsgFrom As String = Nothing, _
                Optional ByVal MsgFromName As String = Nothing, _
                Optional ByVal MsgReplyTo As String = Nothing, _
                Optional ByVal SMTPServer As String = Nothing, _
                Optional ByVal Register1 As String = Nothing, _
                Optional ByVal Register2 As String = Nothing, _
                Optional ByVal SMTPPort As Integer = 25, _
                Optional ByVal MsgBCC As String = "", _
                Optional ByRef NumMsgsSent As Integer = 0) As Boolean

        Dim RecipientAsString As String = ""
        Dim RecipNameAsString As String = ""

        ' Created before the Try so the Finally block can dispose it on every exit path.
        Dim MsgEMail As New MailMessage

        Dim CurrentRtn As Integer
        Dim IsSuccessful As Boolean

        Try
            ' Popped in Finally, so the trace stack stays balanced after Exit Try and after
            ' exceptions.
            CurrentRtn = cMELRADEX.MELRADEX_RoutinePush("SendEmail.SendEmail", -2)
            ErrorMessage = ""
            IsSuccessful = False
            NumMsgsSent = 0

            'Transfer the source variables into the local versions
            If Len(MsgText) > 0 Then
                ' Len of Nothing is 0, so an omitted or empty argument keeps the value already set
                ' on the property.
                m_MsgText = MsgText
            End If
            If Len(MsgTo) > 0 Then
                ' MsgTo, MsgBCC and MsgReplyTo go through their properties so the setters strip
                ' "smtp:". The other arguments are written straight to the fields.
                Me.MsgTo = MsgTo
            End If
            If Len(MsgToName) > 0 Then
                m_MsgToName = MsgToName
            End If

            If Len(MsgBCC) > 0 Then
                Me.MsgBCC = MsgBCC
            End If

            If Len(MsgReplyTo) > 0 Then
                Me.MsgReplyTo = MsgReplyTo
            End If

            If Len(MsgSubject) > 0 Then
                m_MsgSubject = MsgSubject
            End If
            If Len(MsgFrom) > 0 Then
                Me.MsgFrom = MsgFrom
            End If
            If Len(MsgFromName) > 0 Then
                m_MsgFromName = MsgFromName
            End If
            If Len(SMTPServer) > 0 Then
                m_SMTPServer = SMTPServer
            End If
            ' Because 25 is also the default, passing 25 cannot replace a port set earlier through
            ' SMTPPort.
            If SMTPPort <> 25 Then
                m_SMTPPort = SMTPPort
            End If

            If Len(Register1) > 0 Then
                m_Register1 = Register1
            End If
            If Len(Register2) > 0 Then
                m_Register2 = Register2
            End If

            ' Missing To or From ends the call with False before any message is built or sent.
            If Len(m_MsgTo) = 0 Then
                ErrorMessage = MELRADEX_Msg(4416)
                Exit Try
            End If
            If Len(m_MsgFrom) = 0 Then
                ErrorMessage = MELRADEX_Msg(4417)
                Exit Try
            End If
            ' When the address has the form "Name <box@host>", FixEMailAddress also overwrites
            ' m_MsgFromName, which then becomes the From display name.
            m_MsgFrom = FixEMailAddress(m_MsgFrom, m_MsgFromName)
            If Not IsValidEMailFormat(m_MsgFrom) Then
                ErrorMessage = MELRADEX_Msg(4418)
                Exit Try
            End If

            MsgEMail.From = New MailAddress(m_MsgFrom, m_MsgFromName)

            ' Turning ";" into "," first lets callers use either separator while the parse splits
            ' on "," only.
            m_MsgTo = Replace(Expression:=m_MsgTo, Find:=";", Replacement:=",")

            ' Get the first recipient
            RecipientAsString = cMELRADEX.MELRADEX_ParseDelimitedString(m_MsgTo, ",")
            RecipientAsString.Trim()
            ' The first name goes with the first address, the second with the second, and so on. A
            ' shorter name list leaves later addresses without a name.
            RecipNameAsString = cMELRADEX.MELRADEX_ParseDelimitedString(m_MsgToName, ";")
            ' A name written into the address itself ("Name <box@host>") replaces the one taken
            ' from MsgToName.
            RecipientAsString = FixEMailAddress(RecipientAsString, RecipNameAsString)

            'Attempt to send to distribution list
            While RecipientAsString.Length > 0
                ' An invalid address is reported in ErrorMessage and skipped. The remaining
                ' recipients are still sent, but the call then returns False.
                If Not IsValidEMailFormat(RecipientAsString) Then
                    ErrorMessage &= String.Format(MELRADEX_Msg(4419), RecipientAsString, RecipNameAsString) & vbCrLf
                Else
                    Try
                        If RecipNameAsString.Length > 0 Then
                            MsgEMail.To.Add(New MailAddress(RecipientAsString, RecipNameAsString))
                        Else
                            MsgEMail.To.Add(New MailAddress(RecipientAsString))
                        End If
                    Catch Ex As Exception
                        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, Ex, "")
                        ErrorMessage &= String.Format(MELRADEX_Msg(4420), RecipientAsString) & vbCrLf
                    End Try
                End If
                'next recipient
                RecipientAsString = cMELRADEX.MELRADEX_ParseDelimitedString(m_MsgTo, ",")
                RecipientAsString.Trim()
                RecipNameAsString = cMELRADEX.MELRADEX_ParseDelimitedString(m_MsgToName, ";")
                RecipientAsString = FixEMailAddress(RecipientAsString, RecipNameAsString)
            End While

            m_MsgBCC = Replace(Expression:=m_MsgBCC, Find:=";", Replacement:=",")
            ' Get the first recipient
            RecipientAsString = cMELRADEX.MELRADEX_ParseDelimitedString(m_MsgBCC, ",")
            RecipientAsString.Trim()
            ' Bcc recipients never get display names. Any name parsed out by FixEMailAddress is
            ' dropped at the Bcc.Add below.
            RecipNameAsString = ""

            RecipientAsString = FixEMailAddress(RecipientAsString, RecipNameAsString)

            'Attempt to send caller list, if provided
            While RecipientAsString.Length > 0
                If Not IsValidEMailFormat(RecipientAsString) Then
                    ErrorMessage &= String.Format(MELRADEX_Msg(4419), RecipientAsString, RecipNameAsString) & vbCrLf
                Else
                    Try
                        MsgEMail.Bcc.Add(New MailAddress(address:=RecipientAsString))
                    Catch rx As Exception
                        cMELRADEX.cMELRADEXLog.InsertMsg("Recipient exception caught", True, True)
                        cMELRADEX.MELRADEX_ErrAttach(0, "", True, False, -1, False, Nothing, Nothing, rx, "")
                        ErrorMessage &= String.Format(MELRADEX_Msg(4420), RecipientAsString) & vbCrLf
                    End Try
                End If

                'next recipient
                RecipientAsString = cMELRADEX.MELRADEX_ParseDelimitedString(m_MsgBCC, ",")
                RecipientAsString.Trim()
                RecipNameAsString = ""
                RecipientAsString = FixEMailAddress(RecipientAsString, RecipNameAsString)
            End While

            ' Stops before sending when every To and Bcc address was rejected.
            If MsgEMail.To.Count = 0 AndAlso MsgEMail.Bcc.Count = 0 Then
                ErrorMessage &= MELRADEX_Msg(4415)
                Exit Try
            End If

            ' An invalid reply-to address is reported but does not stop the send. Without a
            ' reply-to, SendBatch falls back to the From address.
            If Len(m_MsgReplyTo) > 0 Then
                Me.m_MsgReplyTo = FixEMailAddress(Me.m_MsgReplyTo)
                If Not IsValidEMailFormat(EmailAddress:=m_MsgReplyTo) Then
                    ErrorMessage &= String.Format(MELRADEX_Msg(4421), m_MsgReplyTo) & vbCrLf
                Else
                    MsgEMail.ReplyToList.Clear() 'clear the default ReplyList to clear previous recipients 
                    MsgEMail.ReplyToList.Add(New MailAddress(m_MsgReplyTo))
                End If
            End If

            MsgEMail.Priority = MsgPriority

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(TraceMsgRecipients(MsgEMail), True, True)
            End If

            ' The cleaned subject is stored back, so MsgSubject returns the cleaned text
            ' afterwards.
            m_MsgSubject = ValidSubject(m_MsgSubject)
            MsgEMail.Subject = m_MsgSubject
            cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Subject: {0}", m_MsgSubject), True, True)

            MsgEMail.BodyEncoding = System.Text.Encoding.UTF8
            MsgEMail.SubjectEncoding = System.Text.Encoding.UTF8

            ' Reads the HTMLText property rather than a parameter. An HTML text set earlier on
            ' this object is used in every later call.
            If Len(HTMLText) = 0 Then
                'No HTML version of the message
                MsgEMail.IsBodyHtml = m_IsBodyHtml
                MsgEMail.Body = m_MsgText
            Else
                If Len(m_MsgText) = 0 Then
                    ' No plain text version is available, just use the HTML text
                    MsgEMail.IsBodyHtml = True
                    MsgEMail.Body = HTMLText
                Else
                    'Both versions are available, send the HTML as an alternate view of the plain text
                    Dim avHtml = AlternateView.CreateAlternateViewFromString(
                        "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.0 Transitional//EN""><HTML><HEAD><META http-equiv=Content-Type content=""text/html; charset=utf-8""></HEAD><BODY>" & HTMLText & "</BODY></HTML>", System.Text.Encoding.UTF8, "text/html")
                    avHtml.ContentType = New System.Net.Mime.ContentType("text/html; charset=utf-8")
                    MsgEMail.AlternateViews.Add(avHtml)
                    ' In this branch IsBodyHtml stays False, so the character substitution below
                    ' applies to the plain text only and not to the HTML view.
                    MsgEMail.Body = m_MsgText
                End If
            End If

            ' Runs for every plain-text body, including a MsgText-only message.
            If Not MsgEmail.IsBodyHtml Then
                ' Since the MsgText can be written via a Text (Notepad) application or a web site, that text
                ' often can contain special unicode characters beyond the valid ASCII code page of e-mail servers.
                ' We will identify these invalid characters and substitute the closest 7-bit ASCII equivalent
                ' that can be accepted by anyone, regardless of what code page they might be using.
                Dim sbBODY As New StringBuilder(MsgEMail.Body.Length)
                sbBODY.Append(MsgEMail.Body)
                sbBODY.Replace("‘"c, "'"c)    ' Quote our apostrophe
                sbBODY.Replace("’"c, "'"c)    ' Flip this one here... The "apostrophe" is misused.
                sbBODY.Replace(ChrW(&H93), """"c)  ' Double Quote
                sbBODY.Replace(ChrW(&H94), """"c)  ' Double Quote
                MsgEMail.Body = sbBODY.ToString
                sbBODY = Nothing
            End If

            'Add the attachment

            If m_Attachments IsNot Nothing Then
                ' Added by reference. The Finally block disposes these same objects after the
                ' send.
                For Each Attachment As Attachment In m_Attachments
                    MsgEMail.Attachments.Add(Attachment)
                Next
            End If

            Dim BatchErrors As String = ""
            ' SendBatch clears and refills To and Bcc for each batch, adds the sender copy, and
            ' catches its own send errors into BatchErrors.
            NumMsgsSent = SendBatch(EmailMessage:=MsgEMail, ToDescription:="", ErrorMessages:=BatchErrors)
            ErrorMessage &= BatchErrors

            ' Success means no error text at all. One rejected address makes the result False even
            ' though NumMsgsSent counts the recipients that were sent.
            IsSuccessful = (Len(ErrorMessage) = 0)
            Exit Try

        Catch Ex As SmtpException
            ' SendBatch catches its own failures, so these handlers see errors from building the
            ' message, such as a MailAddress constructor that rejects the From address.
            cMELRADEX.MELRADEX_ErrAttach(0, "StatusCode=" & Ex.StatusCode.ToString, True, False, -1, False, Nothing, Nothing, Ex, "")
            ErrorMessage &= MELRADEXException.MELRADEX_ExceptionMessage(Ex) & vbCrLf & "StatusCode=" & Ex.StatusCode.ToString
            Exit Try
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ErrorMessage &= MELRADEXException.MELRADEX_ExceptionMessage(ex)
            Exit Try

        Finally
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("Message sent to {0} recipients. ", NumMsgsSent) & ErrorMessage, True, True)
            End If

            'If we created the attachment(s), then release the memory we allocated for them
            If m_Attachments IsNot Nothing Then
                ' Caller-supplied attachments from AddAttachment(Attachment) are disposed too, so
                ' they cannot be reused for another message.
                For Each Attachment As Attachment In m_Attachments
                    Attachment.Dispose()
                Next Attachment
            End If

            'Always clear the attachments so that we only apply them once to the
            'e-mail message.
            m_Attachments = Nothing

            If MsgEMail IsNot Nothing Then
                ' Cleared first so that MailMessage.Dispose does not dispose the attachments
                ' already disposed above.
                MsgEMail.Attachments.Clear()
                MsgEMail.Dispose()
                MsgEMail = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(CurrentRtn)
        End Try

        Return IsSuccessful
    End Function

    ''' <summary>
    ''' Certificate validation for SSL
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="certificate"></param>
    ''' <param name="chain"></param>
    ''' <param name="sslPolicyErrors"></param>
    ''' <returns></returns>
    ''' <remarks>Certificate check code is adapted from http://msdn.microsoft.com/en-us/library/system.net.servicepointmanager.servercertificatevalidationcallback(v=vs.80).aspx</remarks>
    Private Function RemoteCertificateValidationCallback(sender As Object, certificate As X509Certificate, _
        chain As X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean

        ' Only a certificate with no policy errors is accepted. Any error, for example a name
        ' mismatch, is logged and the SSL connection is refused.
        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            Return True
        Else
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg(String.Format("RemoteCertificateValidationCallback Certificate is not valid. sslPolicyErrors={0}", sslPolicyErrors.ToString), True, True)
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Remove the "mailto:" & "smtp:" designation, if present, from the email address
    ''' Also, parses out a potential Display Name, if present
    ''' </summary>
    ''' <param name="EMailAddress"></param>
    ''' <param name="DisplayName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FixEMailAddress(EMailAddress As String, Optional ByRef DisplayName As String = "") As String

        ' "smtp:" is checked before "mailto:", so "smtp:mailto:box@host" is fully cleaned while
        ' "mailto:smtp:box@host" keeps "smtp:".
        FixEMailAddress = Trim(EMailAddress)
        If UCase(Left$(FixEMailAddress, 5)) = "SMTP:" Then
            FixEMailAddress = Mid$(FixEMailAddress, 6)
        End If
        If UCase(Left$(FixEMailAddress, 7)) = "MAILTO:" Then
            FixEMailAddress = Mid$(FixEMailAddress, 8)
        End If

        ' This will handle a display name that precedes an address in angle brackets
        Dim StartPos As Integer = 0
        Dim EndPos As Integer = 0
        StartPos = FixEMailAddress.IndexOf("<"c)
        ' Example: """Sales"" <sales@host>" gives the address "sales@host" and the display name
        ' "Sales" once the quotes below are removed. Without a matching ">" after "<", the text is
        ' left as is.
        If StartPos <> -1 Then
            EndPos = FixEMailAddress.IndexOf(">"c)
            If EndPos > StartPos Then
                ' DisplayName changes only when text precedes "<". Otherwise the caller's name is
                ' kept.
                If StartPos > 0 Then
                    DisplayName = FixEMailAddress.Substring(0, StartPos)
                End If
                FixEMailAddress = FixEMailAddress.Substring(StartPos + 1, EndPos - StartPos - 1)
            End If
        End If

        'Common mistake by the uninitiated at times...
        DisplayName = DisplayName.Trim()
        If DisplayName.StartsWith(""""c) AndAlso DisplayName.EndsWith(""""c) Then
            DisplayName = Trim(DisplayName.Substring(1, DisplayName.Length - 2))
        End If
        If DisplayName.StartsWith("'"c) AndAlso DisplayName.EndsWith("'"c) Then
            DisplayName = Trim(DisplayName.Substring(1, DisplayName.Length - 2))
        End If

        'Certainly plenty flexible name lengths...
        'Also, make sure we have a reasonable length for a name 
        If Len(DisplayName) > 150 Then
            ' The result can be 153 characters, which is 150 plus "...".
            DisplayName = DisplayName.Substring(0, 150) & "..."
        End If

        'Common mistake by the uninitiated at times...
        FixEMailAddress = Trim(FixEMailAddress)
        If FixEMailAddress.StartsWith(""""c) AndAlso FixEMailAddress.EndsWith(""""c) Then
            FixEMailAddress = Trim(FixEMailAddress.Substring(1, FixEMailAddress.Length - 2))
        End If
        If FixEMailAddress.StartsWith("'"c) AndAlso FixEMailAddress.EndsWith("'"c) Then
            FixEMailAddress = Trim(FixEMailAddress.Substring(1, FixEMailAddress.Length - 2))
        End If
    End Function

    ''' <summary>
    ''' This procedure is used for adding an e-mail attachment to the e-mail message.
    ''' Most e-mail servers will limit the maximum attachment size in a single e-mail
    ''' message.
    ''' </summary>
    ''' <param name="AttachmentPath"></param>
    ''' <returns></returns>
    ''' <remarks>Returns True if successful</remarks>
    Public Function AddAttachment(AttachmentPath As String) As Boolean
        ' There is no Try here, so an exception from the Attachment constructor goes straight to
        ' the caller.
        Dim CurrentRtn As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddAttachment", -2)

        AddAttachment = False
        If m_Attachments Is Nothing Then
            m_Attachments = New List(Of Attachment)
        End If

        cMELRADEX.cMELRADEXLog.InsertMsg("Creating Attachment " & AttachmentPath, True, True)
        ' This object owns the new attachment and disposes it after the next SendEmail call or in
        ' Dispose.
        m_Attachments.Add(New Attachment(AttachmentPath))
        AddAttachment = True

        cMELRADEX.MELRADEX_RoutinePop(CurrentRtn)
    End Function

    ''' <summary>
    ''' This procedure is used for adding an e-mail attachment to the e-mail message.
    ''' Most e-mail servers will limit the maximum attachment size in a single e-mail
    ''' message.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Returns True if successful</remarks>
    Public Function AddAttachment(Attachment As Attachment) As Boolean
        Dim CurrentRtn As Integer = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".AddAttachment", -2)

        AddAttachment = False
        If m_Attachments Is Nothing Then
            m_Attachments = New List(Of Attachment)
        End If

        ' Ownership passes to this object. The caller's attachment is disposed after the next
        ' SendEmail call or in Dispose.
        m_Attachments.Add(Attachment)
        AddAttachment = True

        cMELRADEX.MELRADEX_RoutinePop(CurrentRtn)
    End Function

    ''' <summary>
    ''' Release memory resources
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' False means a call from code, which does the full cleanup.
        Me.Dispose(False)
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overridable Sub Dispose(FromFinalize As Boolean)

        Dim CurrentRtn As Integer
        Try

            ' During finalization other managed objects may already be finalized, so only a log
            ' entry is written and the attachments are left alone.
            If FromFinalize Then
                cMELRADEX.cMELRADEXLog.InsertMsg("SendEmail.Finalize called", True, True)
                Return
            End If

            CurrentRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".Dispose", -2)

            'If we allocated memory to create attachments, clear them out here
            If m_Attachments IsNot Nothing Then
                For Each Attachment As Attachment In m_Attachments
                    Attachment.Dispose()
                Next Attachment
            End If

            'Then clear the attachments so it doesn't try to free them up again
            m_Attachments = Nothing

            cMELRADEX.MELRADEX_RoutinePop(CurrentRtn)
        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            cMELRADEX.MELRADEX_DebugNotify("", MsgBoxStyle.Critical, False)

        End Try

    End Sub

    ''' <summary>
    ''' Creates and sends an e-mail message
    ''' </summary>
    ''' <param name="clsMELRADEX">Reference to cMELRADEX common library object</param>
    ''' <remarks></remarks>
    Public Sub New(clsMELRADEX As MELRADEXCommon)
        ' Must not be Nothing. Every method here logs and traces through this object.
        cMELRADEX = clsMELRADEX
        cMELRADEX.cMELRADEXLog.InsertMsg("Creating MailMessage class", True, True)
        MELRADEX_MsgToken(4565311075909209814, True)
    End Sub

    ''' <summary>
    ''' Returns TRUE if the e-mail address provided is in a valid format
    ''' </summary>
    ''' <param name="EmailAddress"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsValidEMailFormat(EmailAddress As String) As Boolean
        ' Rejects empty text, any space, "..", anything the MailAddress constructor throws on, and
        ' anything without exactly one "@". The space check means display-name forms such as "Name
        ' <box@host>" never pass, so callers clean with FixEMailAddress first.
        IsValidEMailFormat = False
        Try
            'Bad format if the address is empty, has a space or has double periods
            If Len(EmailAddress) = 0 Then
            ElseIf EmailAddress.IndexOf(" "c) >= 0 Then
                ' Has a space
            ElseIf EmailAddress.IndexOf("..") >= 0 Then
                ' Double periods are not valid
            Else
                ' Built only so that a malformed address throws into the Catch below.
                Dim TestMail As New MailAddress(Address:=EmailAddress)
                Dim TestAddr() As String = EmailAddress.Split("@"c)
                ' For example, "a@b@c" splits into 3 parts and is rejected.
                If TestAddr.Length <> 2 Then
                Else
                    IsValidEMailFormat = True
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Trace all the e-mail recipients for the specified message
    ''' </summary>
    ''' <param name="EMailMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function TraceMsgRecipients(EMailMsg As Net.Mail.MailMessage) As String
        Dim sbMsg As New StringBuilder(2048)
        If EMailMsg.From IsNot Nothing Then
            If Len(EMailMsg.From.DisplayName) > 0 Then
                sbMsg.AppendFormat("From: {0}<{1}>", EMailMsg.From.DisplayName, EMailMsg.From.Address)
            Else
                sbMsg.AppendFormat("From: {0}", EMailMsg.From.Address)
            End If
            sbMsg.Append(vbCrLf)
        End If

        If EMailMsg.ReplyToList IsNot Nothing AndAlso EMailMsg.ReplyToList.Count > 0 Then
            sbMsg.Append("ReplyToList: ")
            For Each ReplyTo As System.Net.Mail.MailAddress In EMailMsg.ReplyToList
                If Len(ReplyTo.DisplayName) > 0 Then
                    sbMsg.AppendFormat("{0}<{1}>, ", ReplyTo.DisplayName, ReplyTo.Address)
                Else
                    sbMsg.AppendFormat("{0}, ", ReplyTo.Address)
                End If
            Next
            ' Safe because the Count > 0 check guarantees at least one ", " was appended. The same
            ' holds for the To and Bcc blocks.
            sbMsg.Length -= 2  'remove the last comma space seperator
            sbMsg.Append(vbCrLf)
        End If

        If EMailMsg.To IsNot Nothing AndAlso EMailMsg.To.Count > 0 Then
            sbMsg.Append("To: ")
            For Each mbrTo As System.Net.Mail.MailAddress In EMailMsg.To
                If Len(mbrTo.DisplayName) > 0 Then
                    sbMsg.AppendFormat("{0}<{1}>, ", mbrTo.DisplayName, mbrTo.Address)
                Else
                    sbMsg.AppendFormat("{0}, ", mbrTo.Address)
                End If
            Next
            sbMsg.Length -= 2  'remove the last comma space seperator
            sbMsg.Append(vbCrLf)
        End If

        If EMailMsg.Bcc IsNot Nothing AndAlso EMailMsg.Bcc.Count > 0 Then
            sbMsg.Append("Bcc: ")
            For Each mbrBcc As System.Net.Mail.MailAddress In EMailMsg.Bcc
                If Len(mbrBcc.DisplayName) > 0 Then
                    sbMsg.AppendFormat("{0}<{1}>, ", mbrBcc.DisplayName, mbrBcc.Address)
                Else
                    sbMsg.AppendFormat("{0}, ", mbrBcc.Address)
                End If
            Next
            sbMsg.Length -= 2  'remove the last comma space seperator
            sbMsg.Append(vbCrLf)
        End If

        ' Do not write content to log since it can contain sensitive information such as credit card data...

        sbMsg.Append("Subject: ")
        sbMsg.Append(EMailMsg.Subject)
        sbMsg.Append(vbCrLf)

        If EMailMsg.Attachments.Count > 0 Then
            sbMsg.AppendFormat("Attachments.Count={0:n0}", EMailMsg.Attachments.Count)
            sbMsg.Append(vbCrLf)
        End If

        Return sbMsg.ToString
    End Function


    ''' <summary>
    ''' Breaks the email recipient list into small batches.
    ''' </summary>
    ''' <param name="EmailMessage">An MailMessage that has been created, and user is to send the message
    ''' to the recipient(s) specified by the To recipient list of the message.</param>
    ''' <param name="ToDescription">Value to be applied to the To address display name. Defaults to the From display name.</param>
    ''' <param name="ErrorMessages">Returns error message</param>
    ''' <param name="MailClient">If nothing is passed in, then a default SmtpClient object will be created.</param>
    ''' <returns>Returns the total count of messages sent</returns>
    ''' <remarks></remarks>
    Public Function SendBatch(EmailMessage As MailMessage, ToDescription As String, ByRef ErrorMessages As String, Optional MailClient As SmtpClient = Nothing) As Integer
        ' Errors are returned here rather than thrown. The return value counts only the recipients
        ' of batches sent before any failure.
        ErrorMessages = ""
        'This holds the count of emails sent
        Dim NumEMailsSent As Integer = 0
        Dim CurrentRtn As Integer
        Dim MyMailClient As Boolean = False
        Try
            CurrentRtn = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".SendBatch", -2)

            Dim I As Integer = 0
            Dim J As Integer = 0

            ' These exceptions are caught below, so the caller gets 0 and the text in
            ' ErrorMessages.
            If EmailMessage Is Nothing Then
                Throw New ArgumentException("Missing e-mail message. ", paramName:="EmailMessage")
            End If

            If EmailMessage.From Is Nothing Then
                Throw New ArgumentException("E-Mail message is missing the sender's e-mail address. ", paramName:="EmailMessage.From")
            End If

            ' SenderAddr is taken from ReplyToList(0), so the sender copy goes to the reply-to
            ' address when one is set, and to From otherwise.
            If EmailMessage.ReplyToList.Count = 0 Then
                EmailMessage.ReplyToList.Add(EmailMessage.From)
            End If

            ' These settings apply only to a client created here. A supplied client is used as
            ' configured, except that the STARTTLS retry can switch its EnableSsl on.
            If MailClient Is Nothing Then
                MyMailClient = True
                If Len(m_SMTPServer) = 0 Then
                    MailClient = New SmtpClient
                Else
                    ' The port is applied only together with an explicit host.
                    MailClient = New SmtpClient(host:=m_SMTPServer)
                    MailClient.Port = m_SMTPPort
                End If
                MailClient.EnableSsl = EnableSsl

                MailClient.DeliveryMethod = Me.DeliveryMethod
                MailClient.PickupDirectoryLocation = Me.PickupDirectoryLocation
                MailClient.Timeout = Me.Timeout
                MailClient.UseDefaultCredentials = False

                ' Credentials are set only when both values are non-empty.
                If Len(Me.Register1) > 0 AndAlso Len(Me.Register2) > 0 Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Setting credentials", True, True)
                    MailClient.Credentials = New NetworkCredential(Me.Register1, Me.Register2)
                Else
                    If Len(m_SMTPServer) > 0 Then
                        cMELRADEX.cMELRADEXLog.InsertMsg("Anonymous Credential will be used. ", True, True)
                    End If
                End If

                If EnableSsl AndAlso MailClient.Credentials Is Nothing Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("Forcing Default Credential of currently logged on user. ", True, True)
                    MailClient.UseDefaultCredentials = True
                End If

            End If

            If EnableSsl Then
                ' This callback is shared by the whole application domain. It replaces any
                ' callback set elsewhere and stays in effect after this call returns.
                ServicePointManager.ServerCertificateValidationCallback = AddressOf Me.RemoteCertificateValidationCallback
            End If
            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                cMELRADEX.cMELRADEXLog.InsertMsg( _
                     String.Format("Sending e-mail to: {0}" & vbCrLf & "DeliveryMethod={1}, PickupDirectoryLocation={2}, " & _
                                   "Timeout={3:n0}, EnableSsl={4}, To.Count={5:n0}, Bcc.Count={6:n0}" _
                                   , ToDescription, _
                                   MailClient.DeliveryMethod.ToString, _
                                   MailClient.PickupDirectoryLocation, _
                                   MailClient.Timeout, _
                                   MailClient.EnableSsl, _
                                   EmailMessage.To.Count, _
                                   EmailMessage.Bcc.Count _
                                   ), _
                    True, True)
            End If

            ' Copies are taken because To and Bcc are cleared for every batch. After return, the
            ' message holds only the last batch's recipients.
            Dim ToList As New List(Of MailAddress)(EmailMessage.To)
            Dim BCCList As New List(Of MailAddress)(EmailMessage.Bcc)

            Dim CopyToSender As Boolean = Me.CopyToSender
            If EmailMessage.ReplyToList.Count = 0 Then
                EmailMessage.ReplyToList.Add(New MailAddress(EmailMessage.From.Address, EmailMessage.From.DisplayName))
            End If
            Dim SenderAddr = EmailMessage.ReplyToList(0).Address.ToLower()

            ' These sender addresses never get a copy.
            If SenderAddr = "support@mailer-a.example" OrElse
               SenderAddr = "support@mailer-b.example" OrElse
               SenderAddr = "support@mailer-c.example" Then
                ' Don't send an e-mail to these addresses
                CopyToSender = False
            End If

            If CopyToSender Then
                ' Only the first match is removed, so the sender does not get the mailing twice.
                ' Exit For is required because changing the list during For Each makes the next
                ' iteration throw.
                For Each mbrTo As MailAddress In ToList
                    If mbrTo.Address.ToLower = SenderAddr Then
                        ToList.Remove(mbrTo)
                        Exit For
                    End If
                Next
                For Each mbrBCC In BCCList
                    If mbrBCC.Address.ToLower = SenderAddr Then
                        BCCList.Remove(mbrBCC)
                        Exit For
                    End If
                Next

                ' With a pickup directory, or when the sender was the only recipient, the copy
                ' becomes an ordinary To entry. It then counts in NumEMailsSent and in the
                ' progress total.
                If CopyToSender AndAlso (MailClient.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory OrElse (ToList.Count = 0 AndAlso BCCList.Count = 0)) Then
                    ToList.Add(New MailAddress(SenderAddr, EmailMessage.ReplyToList(0).DisplayName))
                    CopyToSender = False
                End If
            End If

            'Send to the TO recipients first
            While I < ToList.Count
                Dim MsgSendCount As Integer = 0

                EmailMessage.To.Clear()
                EmailMessage.Bcc.Clear()

                ' Otherwise the copy rides as Bcc on the first To batch when there is no Bcc list.
                ' With a Bcc list, it waits for the first Bcc batch.
                If I = 0 AndAlso BCCList.Count = 0 AndAlso CopyToSender Then
                    EmailMessage.Bcc.Add(New MailAddress(address:=SenderAddr, displayName:=""))
                    CopyToSender = False
                End If

                For I = I To I + Me.MaxRecipientsPerMsg - 1
                    If I >= ToList.Count Then Exit For
                    EmailMessage.To.Add((ToList(I)))
                    MsgSendCount += 1
                Next I

                If cMELRADEX.cMELRADEXLog.LogIsActive Then cMELRADEX.cMELRADEXLog.InsertMsg(Me.TraceMsgRecipients(EmailMessage), True, True)

                ' On MustIssueStartTlsFirst, SSL is switched on and the same batch is sent once
                ' more. EnableSsl then stays True, so later batches take the Else branch. Any
                ' other failure, or a failed retry, ends all remaining batches.
                If Not MailClient.EnableSsl Then
                    Try
                        MailClient.Send(message:=EmailMessage)
                    Catch ex As SmtpException
                        cMELRADEX.MELRADEX_ErrAttach(0, "StatusCode=" & ex.StatusCode.ToString, True, False, -1, False, Nothing, Nothing, ex, "")
                        If ex.StatusCode = SmtpStatusCode.MustIssueStartTlsFirst Then
                            MailClient.EnableSsl = True
                            MailClient.Send(EmailMessage)
                        Else
                            Throw
                        End If
                    End Try
                Else
                    MailClient.Send(EmailMessage)
                End If

                ' Update our records with this number of messages sent
                NumEMailsSent += MsgSendCount

                ' The total is fixed for the whole send, so callers can show NumSent of
                ' NumMessages.
                RaiseEvent MsgSendStatus(NumEMailsSent, ToList.Count + BCCList.Count)
            End While

            'Then send the Blind Carbon Copy batches
            While J < BCCList.Count
                Dim BCC_MsgSendCount As Integer = 0
                EmailMessage.To.Clear()
                EmailMessage.Bcc.Clear()

                ' We must still send a message to the sender with a To line if copy to sender is requested
                If CopyToSender Then
                    ' Each Bcc batch needs a To line. The sender fills it once, and every other
                    ' batch is addressed to NoReply at the From domain.
                    If Len(ToDescription) = 0 Then
                        EmailMessage.To.Add(New MailAddress(address:=SenderAddr, displayName:=EmailMessage.ReplyToList(0).DisplayName))
                    Else
                        EmailMessage.To.Add(New MailAddress(address:=SenderAddr, displayName:=ToDescription))
                    End If
                    CopyToSender = False
                Else
                    ' Index 1 exists because a MailAddress address always contains "@". For
                    ' example, "news@host" gives "NoReply@host".
                    Dim ReplyAddrFromFrom() As String = EmailMessage.From.Address.Split("@"c)
                    If Len(ToDescription) = 0 Then
                        EmailMessage.To.Add("NoReply" & "@" & ReplyAddrFromFrom(1))
                    Else
                        EmailMessage.To.Add(New MailAddress(address:="NoReply" & "@" & ReplyAddrFromFrom(1), displayName:=ToDescription))
                    End If
                End If

                ' Same batching as the To loop. J resumes where the previous batch stopped.
                For J = J To J + Me.MaxRecipientsPerMsg - 1
                    If J >= BCCList.Count Then Exit For
                    EmailMessage.Bcc.Add(BCCList(J))
                    BCC_MsgSendCount += 1
                Next J

                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(Me.TraceMsgRecipients(EmailMessage), True, True)
                End If

                If Not MailClient.EnableSsl Then
                    Try
                        MailClient.Send(EmailMessage)
                    Catch ex As SmtpException
                        cMELRADEX.MELRADEX_ErrAttach(0, "StatusCode=" & ex.StatusCode.ToString, True, False, -1, False, Nothing, Nothing, ex, "")
                        If ex.StatusCode = SmtpStatusCode.MustIssueStartTlsFirst Then
                            MailClient.EnableSsl = True
                            MailClient.Send(EmailMessage)
                        Else
                            Throw
                        End If
                    End Try
                Else
                    MailClient.Send(EmailMessage)
                End If

                ' Update our records with this number of messages sent
                NumEMailsSent += BCC_MsgSendCount

                RaiseEvent MsgSendStatus(NumEMailsSent, ToList.Count + BCCList.Count)
            End While

        Catch ex As System.Net.Mail.SmtpException
            cMELRADEX.MELRADEX_ErrAttach(0, "StatusCode=" & ex.StatusCode.ToString, True, False, -1, False, Nothing, Nothing, ex, "")
            ' Overwrites rather than appends. The return value still reports the batches sent
            ' before the failure.
            ErrorMessages = MELRADEXException.MELRADEX_ExceptionMessage(ex) & vbCrLf & "StatusCode=" & ex.StatusCode.ToString
            Exit Try

        Catch ex As Exception
            MELRADEX_AssertErrAttach(ex, "", "")
            ErrorMessages = MELRADEXException.MELRADEX_ExceptionMessage(ex)
        Finally
            ' Only a client created here is disposed. A supplied client stays with its caller.
            If MyMailClient AndAlso MailClient IsNot Nothing Then
                MailClient.Dispose()
                MailClient = Nothing
            End If
            cMELRADEX.MELRADEX_RoutinePop(CurrentRtn)
        End Try
        Return NumEMailsSent
    End Function

    ''' <summary>
    ''' Assigns the HTML and plain text body segment to the message
    ''' </summary>
    ''' <param name="Msg"></param>
    ''' <param name="HTMLText"></param>
    ''' <param name="PlainText"></param>
    ''' <param name="Variables">If the Dictionary is provided, then the Key is a text string in HTMLText and PlainText, and each instance
    ''' of that variable will be replaced by the Value of the KeyValuePair</param>
    ''' <remarks></remarks>
    Public Sub LoadMessageBody(Msg As Mail.MailMessage, HTMLText As String, PlainText As String, Optional Variables As Dictionary(Of String, String) = Nothing)

        Msg.SubjectEncoding = System.Text.Encoding.UTF8
        Msg.BodyEncoding = System.Text.Encoding.UTF8

        Dim LinkedResources As List(Of LinkedResource) = Nothing

        'NOTE: An HTML email message cannot use a Base64String representation of an image in the same email message that is embedded in the HTML because
        'that can only be included in the HTML as a linkedResource.  When doing Rich Text email via .eml and Outlook express, this is perfectly acceptable,
        ' but in the HTML e-mail requires that it follow the RFC 2045 standards for MIME.  Yahoo and other HTML ignore the Base64String because it is
        ' not an attachment or a content ID, and fail because the src="" is pointing to a data object which is not sent down with the HTML.
        ' The solution is to convert the HTML to use a content id (cid) in the src="" specification.
        ' basically, this loop here looks for:  src="data:image/png;base64,
        Dim sbHTMLText As StringBuilder = Nothing

        If Len(HTMLText) > 0 Then
            ' Variables are replaced before the image scan, so a value may itself contain a data:
            ' image that is then converted.
            If Variables IsNot Nothing Then
                sbHTMLText = New StringBuilder(HTMLText, Len(HTMLText) + 4096)
                ReplaceBodyVariables(sbHTMLText, Variables)
                HTMLText = sbHTMLText.ToString
                ' The builder is emptied and reused as the output buffer, keeping its capacity.
                sbHTMLText.Clear()
            Else
                sbHTMLText = New StringBuilder(Len(HTMLText) + 4096)
            End If

            Dim BaseImages As Boolean = False
            Dim H As Integer = 0
            Dim I As Integer = 0
            Dim J As Integer = 0
            Dim K As Integer = 0
            Dim C As Integer = 0
            Dim searchToken As String = "src=""data:image/"
            'minimum valid size
            'src="data:image/png;base64,a"
            Dim ImageType As String

            While I < HTMLText.Length - 1
                J = HTMLText.IndexOf(searchToken, I, StringComparison.InvariantCultureIgnoreCase)
                If J < 0 OrElse J + 26 > HTMLText.Length Then Exit While

                'Allow for Jpeg and Jpg graphic files, as well as jpe.
                K = J + searchToken.Length
                ImageType = HTMLText.Substring(K, 3).ToLower
                ' "jpeg" is one character longer than "png" or "jpg", so K moves one further.
                ' "image/jpeg;base64," then lines up the same way as "image/jpg;base64,".
                If ImageType = "jpe" Then
                    ImageType = "jpeg"
                    K += 1
                End If
                If ImageType = "jpg" Then ImageType = "jpeg"

                ' An unsupported type stops all conversion. This image and every later one are
                ' copied unchanged by the append after the loop.
                If (ImageType <> "png" AndAlso ImageType <> "jpeg") OrElse HTMLText.Substring(K + 3, 8) <> ";base64," Then
                    ' We do not recognize this HTML embedded image type, abort embedding
                    BaseImages = True
                    Exit While
                Else
                    ' 11 is the 3 type characters plus the 8 characters of ";base64,".
                    K += 11 'Jump to the start of the actual image
                    'Find the end of the src attribute
                    C = HTMLText.IndexOf("""", K)
                    If C < 0 Then Exit While
                End If

                ' Copies the HTML between the previous image and this "src=" unchanged.
                If J > I Then
                    sbHTMLText.Append(HTMLText.Substring(I, J - I))
                End If

                'Content id begins with the number one (MELRADEXImg_1, MELRADEXImg_2)
                H += 1

                'Here we process the base64String type link by adapting to the MIME standard
                'Create the LinkedResource file from the base64String embedded data
                If LinkedResources Is Nothing Then LinkedResources = New List(Of LinkedResource)
                ' Invalid base64 raises a FormatException, which is not caught here and goes to
                ' the caller.
                Dim ImgToByteArray As Byte() = Convert.FromBase64String(HTMLText.Substring(K, C - K))
                Dim imgHTML As New MemoryStream(ImgToByteArray, 0, ImgToByteArray.Length)
                Dim imgResource As New LinkedResource(imgHTML, "image/" & ImageType)
                ' Numbering restarts at 1 on every call, so IDs are unique only within one
                ' message.
                imgResource.ContentId = "MELRADEXImg_" & H.ToString
                If cMELRADEX.cMELRADEXLog.LogIsActive Then
                    cMELRADEX.cMELRADEXLog.InsertMsg(imgResource.ContentId & ": " & HTMLText.Substring(J, C + 1 - J), True, True)
                End If
                LinkedResources.Add(imgResource)

                ' For example, the second image becomes src="cid:MELRADEXImg_2".
                sbHTMLText.AppendFormat("src=""cid:{0}""", imgResource.ContentId)

                ' Scanning resumes just after the closing quote of the replaced src value.
                I = C + 1
            End While

            If I < HTMLText.Length Then
                sbHTMLText.Append(HTMLText.Substring(I))
            End If

            If cMELRADEX.cMELRADEXLog.LogIsActive Then
                ' The converted HTML is logged only when conversion stopped at an unsupported
                ' image.
                If BaseImages Then
                    cMELRADEX.cMELRADEXLog.InsertMsg("sbHTMLText: " & sbHTMLText.ToString, True, True)
                End If
            End If
        End If

        'Always use the PlainText as some e-mail clients are text only!
        Dim sbPlainText As StringBuilder = Nothing
        If Len(PlainText) > 0 Then
            sbPlainText = New StringBuilder(PlainText, Len(PlainText) + 4096)
            If Variables IsNot Nothing Then
                ReplaceBodyVariables(sbPlainText, Variables)
            End If

            With sbPlainText
                ' Since the PlainText can be written via a Text (Notepad) application or a web site, that text
                ' often can contain special unicode characters beyond the valid ASCII code page of e-mail servers.
                ' We will identify these invalid characters and substitute the closest 7-bit ASCII equivalent
                ' that can be accepted by anyone, regardless of what code page they might be using.
                .Replace("‘"c, "'"c)    ' Quote our apostrophe
                .Replace("’"c, "'"c)    ' Flip this one here... The "apostrophe" is misused.
                .Replace(ChrW(&H93), """"c)  ' Double Quote
                .Replace(ChrW(&H94), """"c)  ' Double Quote
            End With
        End If

        ' No HTML gives a plain body, which is empty when there is no plain text either. HTML
        ' alone becomes the body, or an HTML alternate view when it has embedded images. Both
        ' together give a plain body with an HTML alternate view.
        If sbHTMLText Is Nothing Then
            Msg.IsBodyHtml = False
            If sbPlainText Is Nothing Then
                Msg.Body = ""
            Else
                Msg.Body = sbPlainText.ToString
            End If
            Return
        End If

        If sbPlainText Is Nothing AndAlso LinkedResources Is Nothing Then
            Msg.IsBodyHtml = True
            Msg.Body = sbHTMLText.ToString
            Return
        End If

        ' The linked resources are added to this HTML view, so the cid: references resolve within
        ' it.
        Dim avHtml As AlternateView = AlternateView.CreateAlternateViewFromString(sbHTMLText.ToString, Nothing, "text/html")

        If LinkedResources IsNot Nothing Then
            For Each lr As LinkedResource In LinkedResources
                avHtml.LinkedResources.Add(lr)
            Next
        End If

        Msg.AlternateViews.Add(avHtml)

        ' Always need a plain text version since some e-mail clients still cannot read HTML
        Msg.Body = If(sbPlainText Is Nothing, "", sbPlainText.ToString)

    End Sub

    ''' <summary>
    ''' Replaces the dictionary variables into the message
    ''' </summary>
    ''' <param name="MsgText"></param>
    ''' <param name="Variables"></param>
    ''' <remarks></remarks>
    Private Sub ReplaceBodyVariables(MsgText As StringBuilder, Variables As Dictionary(Of String, String))
        ' Keys are replaced in dictionary order, so a value containing a later key is replaced
        ' again. Matching is case-sensitive, an empty key throws an ArgumentException, and a
        ' Nothing value removes the key text.
        For Each KeyValue As KeyValuePair(Of String, String) In Variables
            MsgText.Replace(KeyValue.Key, KeyValue.Value)
        Next
    End Sub

End Class
