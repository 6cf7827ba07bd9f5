' Represents one error, warning or informational message, built from an exception, a text, or
' both. Each constructor fills the message, format arguments and kind, then calls ProcessError,
' which appends the full text to a log file only when the kind is Error. The Message property
' translates the stored text through a shared translator supplied by GetTranslator and fills in
' FormatArgs. SendErrorMessage mails the same full text, with the company details, to the address
' in the SystemEmail setting. The mail settings are read from configuration once and kept in
' shared fields.
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Security
Imports System.IO
Imports System.Net.Mail
Imports EnterpriseCommon.Core

Namespace Core
    <Serializable()>
    Public Class ErrorBase

        ''' <summary>
        ''' Defaults to Error. Only the text-only constructor sets Info, and AnalyzeException may
        ''' change it to Warning. ProcessError logs only when this is Error.
        ''' </summary>
        Public Kind As ErrorKind = ErrorKind.Error
        Protected m_Message As String = ""
        ''' <summary>
        ''' Shared by every ErrorBase and every subclass. It stays Nothing until some GetTranslator
        ''' call returns a value. After that, the first translator found is reused by all instances,
        ''' whatever their type.
        ''' </summary>
        <NonSerialized()> Protected Shared m_Translator As ITranslator

        Protected m_Exception As System.Exception = Nothing
        Public ErrorModule As String    ' web project name 

#Region "Company Information"
        ''' <summary>
        ''' These company fields only feed the mail body built in SendErrorMessage. CompanyID starts
        ''' as Nothing and the others start as empty strings, so an unset field adds nothing to the
        ''' body.
        ''' </summary>
        Private _CompanyID As String
        Private _CompanyName As String = ""
        Private _CompanyAddress1 As String = ""
        Private _CompanyCity As String = ""
        Private _CompanyState As String = ""
        Private _CompanyZip As String = ""
        Private _CompanyCountry As String = ""
        Private _CompanyPhone As String = ""
        Private _CompanyFax As String = ""
        Private _CompanyEmail As String = ""


        Public Property CompanyName() As String
            Get
                Return _CompanyName
            End Get
            Set(value As String)
                _CompanyName = value
            End Set
        End Property

        Public Property CompanyAddress1() As String
            Get
                Return _CompanyAddress1
            End Get
            Set(value As String)
                _CompanyAddress1 = value
            End Set
        End Property

        Public Property CompanyID() As String
            Get
                Return _CompanyID
            End Get
            Set(value As String)
                _CompanyID = value
            End Set
        End Property

        Public Property CompanyCity() As String
            Get
                Return _CompanyCity
            End Get
            Set(value As String)
                _CompanyCity = value
            End Set
        End Property

        Public Property CompanyState() As String
            Get
                Return _CompanyState
            End Get
            Set(value As String)
                _CompanyState = value
            End Set
        End Property

        Public Property CompanyZip() As String
            Get
                Return _CompanyZip
            End Get
            Set(value As String)
                _CompanyZip = value
            End Set
        End Property

        Public Property CompanyCountry() As String
            Get
                Return _CompanyCountry
            End Get
            Set(value As String)
                _CompanyCountry = value
            End Set
        End Property

        Public Property CompanyPhone() As String
            Get
                Return _CompanyPhone
            End Get
            Set(value As String)
                _CompanyPhone = value
            End Set
        End Property

        Public Property CompanyFax() As String
            Get
                Return _CompanyFax
            End Get
            Set(value As String)
                _CompanyFax = value
            End Set
        End Property

        Public Property CompanyEmail() As String
            Get
                Return _CompanyEmail
            End Get
            Set(value As String)
                _CompanyEmail = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Translation is skipped when there is no translator or the stored text is 100 characters
        ''' or longer. In that case the raw text is returned, formatted with FormatArgs if any are
        ''' set. When translating, each argument is translated by its string form. For example,
        ''' "Field {0} is required" with arguments {"Name"} translates both the template and "Name"
        ''' before formatting. A Nothing argument stays Nothing and formats as an empty string.
        ''' </summary>
        Public ReadOnly Property Message() As String
            Get
                ' GetTranslator is called again on each access for as long as it keeps returning
                ' Nothing.
                If m_Translator Is Nothing Then m_Translator = GetTranslator()
                If Not m_Translator Is Nothing AndAlso m_Message.Length < 100 Then
                    Dim translated As String = m_Translator.Translate(m_Message)
                    If FormatArgs Is Nothing Then
                        Return translated
                    Else
                        Dim translatedArgs(FormatArgs.Length - 1) As Object
                        For i As Integer = 0 To FormatArgs.Length - 1
                            If Not FormatArgs(i) Is Nothing Then
                                translatedArgs(i) = m_Translator.Translate(FormatArgs(i).ToString())
                            End If
                        Next
                        Return String.Format(translated, translatedArgs)
                    End If
                Else
                    If FormatArgs Is Nothing Then
                        Return m_Message
                    Else
                        Return String.Format(m_Message, FormatArgs)
                    End If
                End If
            End Get
        End Property

        Private m_FormatArgs() As Object
        ''' <summary>
        ''' The caller can set this at any time. AnalyzeException writes the backing field directly
        ''' for validation errors. Message reads it on every access, so a later change alters the
        ''' text that is returned.
        ''' </summary>
        Property FormatArgs() As Object()
            Get
                Return m_FormatArgs
            End Get
            Set(ByVal Value As Object())
                m_FormatArgs = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns only the exception text, or an empty string when no exception was stored.
        ''' </summary>
        Public ReadOnly Property ErrorDetail() As String
            Get
                Return GetExceptionText(m_Exception)
            End Get

        End Property

        ''' <summary>
        ''' Leaves Kind as Error and the message empty, and does not call ProcessError, so nothing
        ''' is logged.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The base class has no translator, so Message returns the raw text. When ProcessError
        ''' runs from a constructor, an override is called before the derived class's own field
        ''' initializers and constructor body have run.
        ''' </summary>
        Overridable Function GetTranslator() As ITranslator
            Return Nothing
        End Function

        Public Sub New(ByVal Ex As System.Exception)
            AnalyzeException(Ex)
            ProcessError()
        End Sub

        ''' <summary>
        ''' The exception is analyzed first so that ErrorText then replaces its message. Kind and
        ''' FormatArgs still come from the exception. For example, a validation exception keeps the
        ''' Warning kind and the field-name argument under the new text.
        ''' </summary>
        Public Sub New(ByVal ErrorText As String, ByVal ex As System.Exception)
            AnalyzeException(ex)
            m_Message = ErrorText
            ProcessError()
        End Sub

        ''' <summary>
        ''' Info kind means ProcessError writes nothing to the log.
        ''' </summary>
        Public Sub New(ByVal ErrorText As String)
            m_Message = ErrorText
            Kind = ErrorKind.Info
            ProcessError()
        End Sub

        ''' <summary>
        ''' Builds the full text, message plus exception details, only for the Error kind. Warnings
        ''' and info messages are never written to the log from here.
        ''' </summary>
        Private Sub ProcessError()
            Try
                If Kind = ErrorKind.Error Then
                    Dim errMsg As String = GetFullErrorText()
                    WriteErrorLog(errMsg)
                End If
            Finally
            End Try
        End Sub

        Private Shared s_systemEmail As String = Nothing


        Private Shared ReadOnly Property SystemEmail() As String
            Get
                ' Once read, the setting is cached in a shared field. While it is missing or empty,
                ' each access reads the configuration again.
                If s_systemEmail Is Nothing AndAlso Config.GetSetting("SystemEmail", Nothing) IsNot Nothing Then
                    s_systemEmail = Config.GetSetting("SystemEmail", Nothing)
                    If s_systemEmail Is Nothing OrElse s_systemEmail = "" Then
                        s_systemEmail = Nothing
                        Return Nothing
                    End If
                End If
                Return s_systemEmail
            End Get
        End Property


        Private Shared bcc_systemEmail As String = Nothing
        ''' <summary>
        ''' Uses the same caching as SystemEmail. A missing or empty setting means no Bcc recipient
        ''' is added.
        ''' </summary>
        Private Shared ReadOnly Property bccsystemEmail() As String
            Get
                If bcc_systemEmail Is Nothing AndAlso Config.GetSetting("bccsystemEmail", Nothing) IsNot Nothing Then
                    bcc_systemEmail = Config.GetSetting("bccsystemEmail", Nothing)
                    If bcc_systemEmail Is Nothing OrElse bcc_systemEmail = "" Then
                        bcc_systemEmail = Nothing
                        Return Nothing
                    End If
                End If
                Return bcc_systemEmail
            End Get
        End Property


        Private Shared s_systemSMTPServer As String = Nothing
        ''' <summary>
        ''' Uses the same caching as SystemEmail. The value is used as the SMTP client host.
        ''' </summary>
        Private Shared ReadOnly Property SystemSMTPServer() As String
            Get
                If s_systemSMTPServer Is Nothing AndAlso Config.GetSetting("SystemSMTPServer", Nothing) IsNot Nothing Then
                    s_systemSMTPServer = Config.GetSetting("SystemSMTPServer", Nothing)
                    If s_systemSMTPServer Is Nothing OrElse s_systemSMTPServer = "" Then
                        s_systemSMTPServer = Nothing
                        Return Nothing
                    End If
                End If
                Return s_systemSMTPServer
            End Get
        End Property


        ''' <summary>
        ''' Does nothing unless SystemEmail is configured. That address is both sender and
        ''' recipient. When errMsg is omitted, the same text that ProcessError logs is sent. Send
        ''' failures are written to the error log and are not rethrown.
        ''' </summary>
        Public Sub SendErrorMessage(Optional ByVal errMsg As String = Nothing)
            ' m_Message starts as an empty string, so this exits only when a constructor was given
            ' a Nothing text and no exception was stored.
            If m_Message Is Nothing AndAlso m_Exception Is Nothing Then
                Return
            End If

            If SystemEmail Is Nothing Then
                Return
            End If

            If errMsg Is Nothing Then
                errMsg = GetFullErrorText()
            End If

            Dim mailmsg As Net.Mail.MailMessage = Nothing
            Dim client As Net.Mail.SmtpClient = Nothing
            Try
                mailmsg = New Net.Mail.MailMessage
                mailmsg.From = New MailAddress(SystemEmail)
                mailmsg.To.Add(New Net.Mail.MailAddress(SystemEmail))
                If bccsystemEmail IsNot Nothing Then
                    mailmsg.Bcc.Add(bccsystemEmail)
                End If
                ' The local server time goes into the body. The subject is fixed.
                Dim timeStamp As String = DateTime.Now.ToString()

                mailmsg.Subject = "Error Information on Admin Section"
                mailmsg.IsBodyHtml = False
                ' IsBodyHtml is set to True below, so the body is sent as HTML. Line breaks come
                ' from the br tags, vbCrLf renders as whitespace, and errMsg is HTML-encoded.
                mailmsg.Body = "<b>An error occurred in " & CompanyName & vbCrLf & _
                                "at " & timeStamp & "<br>" & _
                                "Please contact the adminstrator with the following information:   " & _
                                "</b><br><br>" & CompanyName & vbCrLf & _
                                "<br>" & CompanyAddress1 & vbCrLf & _
                               "<br>" & CompanyCity & ", " & CompanyState & " " & CompanyZip & " " & CompanyCountry & _
                                "<br> Phone: " & CompanyPhone & "<br>Fax: " & CompanyFax & _
                                "<br>Email: " & CompanyEmail & _
                                "<br><br><br><br>" & vbCrLf & Net.WebUtility.HtmlEncode(errMsg)

                mailmsg.IsBodyHtml = True

                ' Send email
                client = New Net.Mail.SmtpClient()
                client.Host = SystemSMTPServer
                client.Send(mailmsg)

            Catch ex As Exception
                ' Mail failures go to the file log, so a caller of SendErrorMessage never sees an
                ' exception from sending.
                WriteErrorLog(GetExceptionText(ex))
            Finally
                If Not client Is Nothing Then client.Dispose()
                If Not mailmsg Is Nothing Then mailmsg.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Appends one entry to errorlog.txt in the directory named by the ErrorLogPath setting.
        ''' When that setting is absent or the directory does not exist, it only writes a debug
        ''' message. All exceptions are caught and reported through Diag.Dbg, so logging never
        ''' throws to the caller.
        ''' </summary>
        Public Sub WriteErrorLog(ByVal errMsg As String)
            Dim sw As StreamWriter = Nothing
            Try
                Dim fileName As String = Config.GetSetting("ErrorLogPath", Nothing)
                If fileName Is Nothing OrElse Not Directory.Exists(fileName) Then
                    Diag.Dbg("Directory " & fileName & " for error log doesn't exists")
                    Return
                End If
                ' "C:\logs\" and "C:\logs" both give "C:\logs\errorlog.txt".
                fileName = Path.Combine(fileName, "errorlog.txt")
                ' delete log when size > 1 MB
                Dim fs As New FileStream(fileName, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                ' The check runs before the new entry is written. A log of 1,200,000 bytes is
                ' emptied and then gets this entry as its only content. A log of 999,999 bytes is
                ' kept and grows past the limit.
                If fs.Length >= 1000000 Then fs.SetLength(0)

                ' The StreamWriter takes over the FileStream. Closing the writer also closes the
                ' file.
                sw = New StreamWriter(fs)
                'append message into the log
                sw.BaseStream.Seek(0, SeekOrigin.End)
                sw.Write(vbCr & "Log Entry : ")
                ' Writes an entry header such as "Log Entry : 10:15:02 AM Monday, ..." in the
                ' current culture's long time and date formats, followed by the message and a
                ' separator line.
                sw.Write("{0} {1} " & vbCrLf, DateTime.Now.ToLongTimeString(), DateTime.Now.ToLongDateString())
                sw.Write(errMsg & vbCrLf)
                sw.Write("------------------------------------" & vbCrLf)
                sw.Flush()
                sw.Close()
            Catch ex As Exception
                Diag.Dbg("Can't write error log " & ex.Message)
            Finally
                If Not sw Is Nothing Then sw.Close()
            End Try
        End Sub

        ''' <summary>
        ''' Combines the translated, formatted Message and the exception text on separate lines.
        ''' When there is no exception, the second line is empty.
        ''' </summary>
        Private Function GetFullErrorText() As String

            Return Message & vbCrLf & GetExceptionText(m_Exception)
        End Function

        ''' <summary>
        ''' Overridable so that subclasses can shape the detail text. The base version uses
        ''' Exception.ToString, which includes the type, message, stack trace and inner exceptions.
        ''' </summary>
        Protected Overridable Function GetExceptionText(ByVal e As System.Exception) As String
            If e Is Nothing Then Return ""
            Return e.ToString()
        End Function

        '*********************************************************************
        '
        ' AnalyzeException Method
        '
        '*********************************************************************
        '
        ' Sets the message, format arguments and kind from the exception.
        '
        '*********************************************************************

        Private Sub AnalyzeException(ByVal ex As System.Exception)
            ' A Nothing exception leaves the message, kind and arguments unchanged.
            If ex Is Nothing Then Return
            m_Exception = ex
            If TypeOf (ex) Is EnterpriseCommon.Validation.ValidationException Then
                ' OversizedValue's text is the same as OutOfRange's. A ProblemType not listed here
                ' keeps the current message but still sets Warning and the format argument.
                Select Case CType(ex, EnterpriseCommon.Validation.ValidationException).ProblemType
                    Case EnterpriseCommon.Validation.ProblemType.MissingValue
                        m_Message = StandardError.RequiredFieldValidationError
                    Case EnterpriseCommon.Validation.ProblemType.NonUniqueValue
                        m_Message = StandardError.NonUniqueFieldValidationError
                    Case EnterpriseCommon.Validation.ProblemType.OutOfRange
                        m_Message = StandardError.OutOfRangeError

                    Case EnterpriseCommon.Validation.ProblemType.OversizedValue
                        m_Message = StandardError.OversizedValueValidationError
                    Case EnterpriseCommon.Validation.ProblemType.InvalidValue
                        m_Message = StandardError.IvalidValueValidationError
                End Select
                Kind = ErrorKind.Warning
                ' The field names are joined into one argument for {0}. For example, FieldNames
                ' {"FirstName", "LastName"} becomes "FirstName, LastName".
                m_FormatArgs = New String() {String.Join(", ", CType(ex, EnterpriseCommon.Validation.ValidationException).FieldNames)}
            ElseIf TypeOf ex Is StoredProcedureException OrElse _
                TypeOf (ex) Is DuplicateKeyException Then
                ' These messages are kept verbatim as warnings, so they are shown but not logged.
                m_Message = ex.Message()
                Kind = ErrorKind.Warning
            ElseIf TypeOf ex Is EnterpriseCommon.Security.AccessDeniedException Then
                m_Message = StandardError.AccessDeniedError
                Kind = ErrorKind.Error
            Else
                ' The prefix counts toward the 100-character limit that Message checks before
                ' translating.
                m_Message = "ERROR: " & ex.Message()
                Kind = ErrorKind.Error
            End If
        End Sub

    End Class
End Namespace
