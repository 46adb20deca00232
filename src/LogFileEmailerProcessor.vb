Imports System.Net.Mail
Imports System.Text
Imports System.IO
Imports System.Net.Mime
Imports System.Data.SqlClient


''' <summary>
''' Emails today's log file to support only when GetEmailLogFileToSupport returns True, then
''' clears that request through UpdateEmailLogFileToSupport once the send succeeds.
''' </summary>
Public Class LogFileEmailerProcessor
    Inherits CsServiceIterationProcessor


#Region "Fields"

    ''' <summary> A tab followed by a bullet, used to list items in the email body. </summary>
    Private Shared TabbedBullet As String = vbTab & Chr(149) & " " ' Bullet

#End Region


#Region "Constructors"
#End Region


#Region "Properties"

    ''' <summary> A List of the Systems that are connected to this 'ExternalSystemsConnector'. </summary>
    Public Property ConnectedSystems As List(Of String)

    ''' <inheritdoc cref="CsService.GatewayName" />
    Public Property GatewayName As String

    ''' <inheritdoc cref="IInstanceInfo.InstanceLocation" />
    Public Property InstanceLocation As String

    ''' <inheritdoc cref="IInstanceInfo.InstanceCode" />
    Public Property InstanceCode As String

    ''' <inheritdoc cref="IInstanceInfo.InstanceDescription" />
    Public Property InstanceDescription As String

    ''' <summary> The function that returns whether today's Log File should be emailed to Support. </summary>
    Public GetEmailLogFileToSupport As Func(Of Boolean)

    ''' <summary> The action that is invoked with <c>False</c> once the Log File has been emailed to Support. </summary>
    Public UpdateEmailLogFileToSupport As Action(Of Boolean)

    ''' <summary>
    ''' The name of the User that requested this Email.
    ''' <para><u>Note</u>: If this is left <c>Nothing</c>, the User is reported as unknown.</para>
    ''' </summary>
    Public Property RequestedByUserName As String

    ''' <summary>
    ''' The Date and Time that this Email was requested.
    ''' <para><u>Note</u>: If this is left <c>Nothing</c>, no request time is reported.</para>
    ''' </summary>
    Public Property RequestedAtTime As DateTime?

#End Region


#Region "Methods"

    ''' <inheritdoc />
    Protected Overrides Sub ThreadIterationExecutionStub()
        Dim _Caller As String = Me.GetType().Name & ".ThreadIterationExecutionStub"

        ' Both delegates must be set; if either is missing, the iteration is logged as skipped
        ' and nothing is sent or cleared.
        If GetEmailLogFileToSupport Is Nothing Then
            Dim _ErrorMessage As String = "Function GetEmailLogFileToSupport not specified."
            LogFile.EnterException(_Caller, New NullReferenceException(_ErrorMessage), _ErrorMessage)
            WriteToLog_IterationSkipped(_Caller, _ErrorMessage)
            Return
        End If

        If UpdateEmailLogFileToSupport Is Nothing Then
            Dim _ErrorMessage As String = "Function UpdateEmailLogFileToSupport not specified."
            LogFile.EnterException(_Caller, New NullReferenceException(_ErrorMessage), _ErrorMessage)
            WriteToLog_IterationSkipped(_Caller, _ErrorMessage)
            Return
        End If

        ' When no email is requested, the iteration ends here without any trace entry.
        If Not GetEmailLogFileToSupport.Invoke() Then Return

        'Send an Email of today's Log File.
        LogFile.EnterTrace(_Caller, "Sending Today's Log File.")

        Dim _Attachment As Attachment = Nothing
        Dim _LogFileInfo As New FileInfo(LogFile.LogFilePathName)
        Dim _AttachmentInformation As String = Nothing

        If Not _LogFileInfo.Exists Then
            _AttachmentInformation = "No Log File exists for Today."
        ElseIf _LogFileInfo.Length >= 10485760 Then  '10 Mega Bytes
            _AttachmentInformation = String.Format("Today's Log File is larger than 10 Mega Bytes ({0:N2}MB). It will NOT be included in the email.", _LogFileInfo.Length / 1024 ^ 2)
        ElseIf _LogFileInfo.Exists AndAlso _LogFileInfo.Length < 10485760 Then  '10 Mega Bytes
            _AttachmentInformation = String.Format("Today's Log File is ""{0}"".", LogFile.LogFileName)

            _Attachment = New Attachment(LogFile.LogFilePathName, MediaTypeNames.Application.Octet)
            Dim _ContentDisposition As ContentDisposition = _Attachment.ContentDisposition
            ' The file's own timestamps are copied so that the attachment carries them.
            _ContentDisposition.CreationDate = _LogFileInfo.CreationTime
            _ContentDisposition.ModificationDate = _LogFileInfo.LastWriteTime
            _ContentDisposition.ReadDate = _LogFileInfo.LastAccessTime
        End If

        LogFile.EnterTrace(_Caller, _AttachmentInformation)


        Dim _MailSubject As String = String.Format("{0} @ {1} - Gateway Service Log File",
                                                   If(String.IsNullOrWhiteSpace(GatewayName), "UNSPECIFIED GATEWAY", GatewayName),
                                                   If(String.IsNullOrWhiteSpace(InstanceLocation), "UNSPECIFIED INSTANCE LOCATION", InstanceLocation))

        ' Placeholders in angle brackets are written first and substituted further down. The
        ' instance placeholders are only written when their values are not blank, so their
        ' later Replace calls have nothing to match otherwise.
        Dim _MailBody As New StringBuilder(512)
        _MailBody.AppendLine(_MailSubject)
        _MailBody.AppendLine()
        _MailBody.AppendLine(_AttachmentInformation)
        _MailBody.AppendLine()
        _MailBody.AppendLine("This Email was sent on demand as requested via the <GatewayName> Configurator.")
        ' Uses Append with no line break because the request text ends with its own line
        ' break. When there is no request info, this placeholder becomes empty and only the
        ' following blank line remains.
        _MailBody.Append("<LogRequestAuditInfo>")
        _MailBody.AppendLine()
        _MailBody.AppendLine(String.Format("Name of computer running the service: ""{0}""", "<ComputerName>"))
        If Not String.IsNullOrWhiteSpace(InstanceCode) Then _MailBody.AppendLine(String.Format("Instance Code: ""{0}""", "<InstanceCode>"))
        If Not String.IsNullOrWhiteSpace(InstanceDescription) Then _MailBody.AppendLine(String.Format("Instance Description: ""{0}""", "<InstanceDescription>"))
        _MailBody.AppendLine()
        If ConnectedSystems IsNot Nothing AndAlso ConnectedSystems.Any() Then
            _MailBody.AppendLine("Connected Systems:")
            ConnectedSystems.ForEach(Sub(_Info) _MailBody.Append(TabbedBullet).AppendLine(_Info))
        End If

        _MailBody.Replace("<GatewayName>", If(String.IsNullOrWhiteSpace(GatewayName), "UNSPECIFIED GATEWAY", GatewayName))
        _MailBody.Replace("<ComputerName>", My.Computer.Name)
        _MailBody.Replace("<InstanceCode>", InstanceCode)
        _MailBody.Replace("<InstanceDescription>", InstanceDescription)

        Dim _RequestInfo As New StringBuilder(128)
        ' The audit line is written if either the user or the time is known; a missing user is
        ' shown as UNKNOWN USER. The d and t formats follow the current culture.
        If Not String.IsNullOrWhiteSpace(RequestedByUserName) Or RequestedAtTime.HasValue Then
            With _RequestInfo
                .AppendFormat("This Email was requested by {0}", If(String.IsNullOrWhiteSpace(RequestedByUserName), "UNKNOWN USER", RequestedByUserName))
                If RequestedAtTime.HasValue Then
                    .AppendFormat(" on {0:d} at {0:t}", RequestedAtTime.Value)
                End If
                .AppendLine(".")
            End With
        End If
        _MailBody.Replace("<LogRequestAuditInfo>", _RequestInfo.ToString())

        ' Warnings are added after all placeholders have been replaced, so their text is never
        ' substituted.
        Dim _Warnings As New List(Of String)
        If String.IsNullOrWhiteSpace(GatewayName) Then _Warnings.Add("The Gateway Name has not been specified.")
        If String.IsNullOrWhiteSpace(InstanceLocation) Then _Warnings.Add("The InstanceLocation tag in the .config file has not been specified.")
        If _Warnings.Any Then
            _MailBody.AppendLine().AppendLine("WARNINGS:")
            _Warnings.ForEach(Sub(_Warning) _MailBody.Append(TabbedBullet).AppendLine(_Warning))
        End If

        Try
            Try
                EmailSupportMailBox.Send(Nothing, If(String.IsNullOrWhiteSpace(GatewayName), "UNSPECIFIED GATEWAY", GatewayName) & " Service", _MailSubject, _MailBody.ToString(), _Attachment)
            Finally
                ' The attachment holds the live log file open until it is disposed.
                _Attachment?.Dispose()
            End Try
            LogFile.EnterTrace(_Caller, "Email sent to FenvoRix Support.")
            ' The request is cleared only after a successful send. If Send throws, the catch
            ' only logs the error and the request stays as it was.
            UpdateEmailLogFileToSupport.Invoke(False)

        Catch _Exception As Exception
            LogFile.EnterException(_Caller, _Exception, "An exception occurred while sending the ""Service Log File"" email.")
        End Try
    End Sub

#Region "STATIC"
#Region "Methods"

    ''' <summary> (Static) Gets a String containing the Sql Connection information, for the built String for an <see cref="SqlConnection" />. </summary>
    ''' <param name="databaseAlias"> The Database alias. Case Sensitive. </param>
    ''' <param name="connectionString"> The connection string specified in the Config File. </param>
    ''' <returns> A String containing the Sql Connection information, for the built String for an <see cref="SqlConnection" />. </returns>
    Public Shared Function GetSqlConnectionInformation(ByVal databaseAlias As String,
                                                       ByVal connectionString As String) As String

        ' Never throws for bad input. An empty or unparsable string gives "UNSPECIFIED" for
        ' both server and database, and the warning is appended after the final period,
        ' starting with a space. For example: Alias  ::  Database Server: "UNSPECIFIED",
        ' Database Name: "UNSPECIFIED". Connection string is Empty or config file does not
        ' exist.
        Dim _SqlConnectionStringBuilder As Data.SqlClient.SqlConnectionStringBuilder = New SqlConnectionStringBuilder
        Dim _Warning As String = Nothing

        If String.IsNullOrWhiteSpace(connectionString) Then
            _Warning = " Connection string is Empty or config file does not exist."
        Else
            Try
                _SqlConnectionStringBuilder.ConnectionString = connectionString
            Catch _Exception As Exception
                _Warning = " Connection string is in an invalid format."
            End Try
        End If

        Return String.Format("{0}  ::  Database Server: ""{1}"", Database Name: ""{2}"".{3}",
                             databaseAlias,
                             If(String.IsNullOrWhiteSpace(_SqlConnectionStringBuilder.DataSource), "UNSPECIFIED", _SqlConnectionStringBuilder.DataSource),
                             If(String.IsNullOrWhiteSpace(_SqlConnectionStringBuilder.InitialCatalog), "UNSPECIFIED", _SqlConnectionStringBuilder.InitialCatalog),
                             _Warning)
    End Function

#End Region
#End Region
#End Region

End Class
