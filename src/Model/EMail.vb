' Holds the two JSON-backed settings objects the program loads before sending one mail. EMail
' carries the sender identity and SMTP connection values, and MailSend carries recipients,
' subject, body and attachments. Program deserializes each object from its own text file in the
' program folder. When that file is missing, Program serializes a freshly constructed instance
' there instead, so the constructors' values are what a first run writes out. Every property wraps
' a private string field under the same JSON name, and null values are skipped both when writing
' and when reading.
Imports Newtonsoft.Json

Namespace Model
    ''' <summary>
    ''' Newtonsoft runs the parameterless constructor before applying the JSON, so any key absent
    ''' from EMail_Send.txt, or given as null, keeps the default set in New; for example a file
    ''' holding only {"Port":"25"} still uses the default host and SSL but connects on port 25.
    ''' </summary>
    Public Class EMail

        'Mail Content
        Private f_FromEMailAdress As String
        <JsonProperty("FromEMailAdress", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property FromEMailAdress As String
            Get
                Return f_FromEMailAdress
            End Get
            Set(value As String)
                f_FromEMailAdress = value
            End Set
        End Property

        Private f_ReplyEMailAdress As String
        <JsonProperty("ReplyEMailAdress", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property ReplyEMailAdress As String
            Get
                Return f_ReplyEMailAdress
            End Get
            Set(value As String)
                f_ReplyEMailAdress = value
            End Set
        End Property

        Private f_FromEMailName As String
        <JsonProperty("FromEMailName", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property FromEMailName As String
            Get
                Return f_FromEMailName
            End Get
            Set(value As String)
                f_FromEMailName = value
            End Set
        End Property

        'SMTP Settings
        Private f_Host As String
        <JsonProperty("Host", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property Host As String
            Get
                Return f_Host
            End Get
            Set(value As String)
                f_Host = value
            End Set
        End Property

        Private f_User As String
        <JsonProperty("User", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property User As String
            Get
                Return f_User
            End Get
            Set(value As String)
                f_User = value
            End Set
        End Property

        Private f_Pass As String
        <JsonProperty("Pass", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property Pass As String
            Get
                Return f_Pass
            End Get
            Set(value As String)
                f_Pass = value
            End Set
        End Property

        ''' <summary>
        ''' SSL is kept as text and turned into a Boolean with CBool when the client is built, so it
        ''' must read "True" or "False" (any case) or a numeric string; any other value throws there
        ''' and the error ends up in the result file.
        ''' </summary>
        Private f_SSL As String
        <JsonProperty("SSL", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property SSL As String
            Get
                Return f_SSL
            End Get
            Set(value As String)
                f_SSL = value
            End Set
        End Property

        ''' <summary>
        ''' Port is text as well and goes through CInt, so "587" becomes 587; a non-numeric value
        ''' throws before any connection is attempted.
        ''' </summary>
        Private f_Port As String
        <JsonProperty("Port", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property Port As String
            Get
                Return f_Port
            End Get
            Set(value As String)
                f_Port = value
            End Set
        End Property

        ''' <summary>
        ''' These values are serialized unchanged into EMail_Send.txt on a first run, and they
        ''' remain the fallbacks for any key the file later omits.
        ''' </summary>
        Public Sub New()
            f_FromEMailAdress = "sender@mailtool.example"
            f_ReplyEMailAdress = "team@mailtool.example"
            f_FromEMailName = "EMail TOOL"

            f_Host = "mail.mailtool.example"
            f_User = "sender@mailtool.example"
            f_Pass = "*intern*"
            f_SSL = "True"
            f_Port = "587"

        End Sub
    End Class

    ''' <summary>
    ''' ToEMailAdress goes straight into the MailMessage constructor, which accepts the "Name
    ''' &lt;address&gt;" form and a comma-separated list; CC and BCC are each parsed as a single
    ''' MailAddress, so each takes exactly one address, and an empty string means none.
    ''' </summary>
    Public Class MailSend
        Private f_ToEMailAdress As String
        <JsonProperty("ToEMailAdress", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property ToEMailAdress As String
            Get
                Return f_ToEMailAdress
            End Get
            Set(value As String)
                f_ToEMailAdress = value
            End Set
        End Property

        Private f_CCEMailAdress As String
        <JsonProperty("CCEMailAdress", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property CCEMailAdress As String
            Get
                Return f_CCEMailAdress
            End Get
            Set(value As String)
                f_CCEMailAdress = value
            End Set
        End Property

        Private f_BCCEMailAdress As String
        <JsonProperty("BCCEMailAdress", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property BCCEMailAdress As String
            Get
                Return f_BCCEMailAdress
            End Get
            Set(value As String)
                f_BCCEMailAdress = value
            End Set
        End Property

        Private f_Subject As String
        <JsonProperty("Subject", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property Subject As String
            Get
                Return f_Subject
            End Get
            Set(value As String)
                f_Subject = value
            End Set
        End Property

        Private f_Body As String
        <JsonProperty("Body", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property Body As String
            Get
                Return f_Body
            End Get
            Set(value As String)
                f_Body = value
            End Set
        End Property

        ''' <summary>
        ''' If any listed file cannot be opened, Program returns an error before creating the SMTP
        ''' client, so no mail is sent at all.
        ''' </summary>
        Private f_FileList As String
        <JsonProperty("FileList", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property FileList As String
            Get
                Return f_FileList
            End Get
            Set(value As String)
                f_FileList = value
            End Set
        End Property

        ''' <summary>
        ''' These defaults make a first run send a test message, with both settings files attached,
        ''' to the same address used as the default reply address.
        ''' </summary>
        Public Sub New()
            f_ToEMailAdress = "Support-Team <team@mailtool.example>"
            f_CCEMailAdress = "Sender <team@mailtool.example>"
            ' BCC is empty by default, so Program's length test skips it; a null in the file is
            ' ignored and this empty string stays in place.
            f_BCCEMailAdress = ""
            f_Subject = "EMailSend Version 8.0 Testmail."
            f_Body = "Im Anhang die default EMail_Send.txt mit dem Server, Passwort und default Absender usw.  Es wird Port 587 mit SSL benötigt!" & vbCrLf &
                "und die default MailSend.txt mit Empfänger, Subject und diesem Body." & vbCrLf &
                "Das Resultat wird in MailSendBack.txt gespeichert als OK oder ERROR: Fehlermeldung."
            ' Program splits this on commas and trims each part, so "a.txt, b.txt" attaches a.txt
            ' and b.txt. Relative names resolve against the working directory, not the program
            ' folder, so the defaults name the two settings files there by full path. An empty
            ' string means no attachments.
            f_FileList = AppContext.BaseDirectory & "EMail_Send.txt, " & AppContext.BaseDirectory & "MailSend.txt"
        End Sub
    End Class
End Namespace
