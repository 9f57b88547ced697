''' <summary>
''' Each test runs Program.Main as the program runs it: the settings files beside the program,
''' a fresh working directory, and netDumbster as the SMTP server. Main shares module fields and
''' these files, so all tests stay in this one class, where xunit runs them one after another.
''' </summary>
Public Class ProgramTests
    ''' <summary>
    ''' AppContext.BaseDirectory ends with a directory separator, so plain concatenation with a file
    ''' name gives a full path in the form the first-start test expects in Main's console text.
    ''' </summary>
    Private ReadOnly cBaseDir As String = AppContext.BaseDirectory

    ''' <summary>
    ''' Writes the two settings files (Nothing deletes one), makes the named files in a new working
    ''' directory, resets the module fields as a new process has them, and runs Main.
    ''' </summary>
    Private Function RunMain(cEMailJSon As String, cMailSendJSon As String, ParamArray aFiles As String()) As (Console As String, Back As String)
        ' Each pair holds a settings file name and the JSON for it. Deleting first means a Nothing
        ' entry leaves no file at all, as on a first start.
        For Each oSetting In {("EMail_Send.txt", cEMailJSon), ("MailSend.txt", cMailSendJSon)}
            File.Delete(cBaseDir & oSetting.Item1)
            If oSetting.Item2 IsNot Nothing Then File.WriteAllText(cBaseDir & oSetting.Item1, oSetting.Item2)
        Next
        For Each cField In {"oEMail", "oMailSend"}
            Dim oField As FieldInfo = GetType(Program).GetField(cField, BindingFlags.NonPublic Or BindingFlags.Static)
            ' Activator.CreateInstance needs a parameterless constructor on each field type, so
            ' every run starts from that type's defaults rather than from whatever an earlier test
            ' left in the fields.
            oField.SetValue(Nothing, Activator.CreateInstance(oField.FieldType))
        Next

        ' Main resolves the names in FileList and writes MailSendBack.txt against the current
        ' directory, so each run gets its own new temporary directory and finds only the files
        ' created below.
        Dim cWorkDir As String = Directory.CreateTempSubdirectory().FullName
        Dim cOldDir As String = Directory.GetCurrentDirectory()
        Dim oOldOut As TextWriter = Console.Out
        Dim oConsole As New StringWriter()
        Try
            Directory.SetCurrentDirectory(cWorkDir)
            For Each cFile In aFiles
                File.WriteAllText(cFile, "content of " & cFile)
            Next
            ' Output is redirected only after the files are written, so oConsole captures nothing
            ' but Main's own output.
            Console.SetOut(oConsole)
            Program.Main({})
        Finally
            ' This restore happens even when Main throws; without it, later tests would write into
            ' this StringWriter and run inside a directory that has been deleted.
            Console.SetOut(oOldOut)
            Directory.SetCurrentDirectory(cOldDir)
        End Try
        ' The working directory is already restored here, so the full path is needed. If Main
        ' wrote no MailSendBack.txt, this read throws and the test fails.
        Dim cBack As String = File.ReadAllText(Path.Combine(cWorkDir, "MailSendBack.txt"))
        Directory.Delete(cWorkDir, True)
        Return (oConsole.ToString(), cBack)
    End Function

    Private Function ServerSettings(oServer As SimpleSmtpServer) As EMail
        ' Port and SSL are strings in the settings. The port is the one netDumbster chose, and SSL
        ' is "False" because that server speaks plain SMTP.
        Return New EMail() With {.Host = "127.0.0.1", .Port = CStr(oServer.Configuration.Port), .SSL = "False",
            .FromEMailAdress = "anna@shop.test", .FromEMailName = "Anna Shop", .ReplyEMailAdress = "help@shop.test", .Pass = "geheim"}
    End Function

    Private Function Message(cFileList As String) As MailSend
        Return New MailSend() With {.ToEMailAdress = "Bob Buyer <bob@shop.test>", .CCEMailAdress = "cc@shop.test",
            .BCCEMailAdress = "bcc@shop.test", .Subject = "Grüße aus Köln", .Body = "Hallo Bob", .FileList = cFileList}
    End Function

    Private Function Recipients(oMail As SmtpMessage) As String()
        ' To, Cc and Bcc are merged and sorted so the assertion does not depend on the server's
        ' order. For example, bob, cc and bcc come out as bcc, bob, cc.
        Return oMail.ToAddresses.Concat(oMail.CcAddresses).Concat(oMail.BccAddresses).Select(Function(o) o.Address).OrderBy(Function(c) c).ToArray()
    End Function

    <Fact>
    Public Sub FirstStartWritesTheDefaultsBesideTheProgram()
        Dim oRun = RunMain(Nothing, Nothing)

        ' The file must match the same serializer's output for a new object exactly, key order
        ' included.
        Assert.Equal(JsonConvert.SerializeObject(New EMail()), File.ReadAllText(cBaseDir & "EMail_Send.txt"))
        Assert.Equal(JsonConvert.SerializeObject(New MailSend()), File.ReadAllText(cBaseDir & "MailSend.txt"))
        Assert.Contains("Default EMail saved:" & cBaseDir & "EMail_Send.txt", oRun.Console)
        Assert.Contains("Default MailSend saved:" & cBaseDir & "MailSend.txt", oRun.Console)
        ' With only default settings no mail can go out, so the back file holds an error.
        Assert.StartsWith("ERROR:", oRun.Back)
    End Sub

    <Fact>
    Public Sub SendDeliversOneMailWithRecipientsSenderAndAttachments()
        Using oServer = SimpleSmtpServer.Start()
            Dim oRun = RunMain(JsonConvert.SerializeObject(ServerSettings(oServer)), JsonConvert.SerializeObject(Message("a.txt, b.txt")), "a.txt", "b.txt")

            Assert.Equal("OK", oRun.Back)
            Dim oMail As SmtpMessage = Assert.Single(oServer.ReceivedEmail)
            Assert.Equal({"bcc@shop.test", "bob@shop.test", "cc@shop.test"}, Recipients(oMail))
            ' The display name is written unquoted in ToEMailAdress but arrives quoted in the
            ' header.
            Assert.Equal("""Bob Buyer"" <bob@shop.test>", oMail.Headers("To"))
            Assert.Equal("""Anna Shop"" <anna@shop.test>", oMail.Headers("From"))
            Assert.Equal("help@shop.test", Assert.Single(oMail.ReplyToAddresses).Address)
            Assert.Equal("Grüße aus Köln", oMail.Subject)
            Assert.Equal("Hallo Bob", oMail.MessageParts(0).BodyData.Trim())
            Assert.Contains("name=a.txt", oMail.Data)
            Assert.Contains("name=b.txt", oMail.Data)
            ' The password appears masked in the console output, and the next assertion checks
            ' that the real value appears nowhere.
            Assert.Contains("""Pass"":""*****""", oRun.Console)
            Assert.DoesNotContain("geheim", oRun.Console)
        End Using
    End Sub

    ''' <summary>
    ''' The rows cover these cases: missing.txt is never created; SSL is set against a plain server;
    ''' and "smtp" is not a number for the port.
    ''' </summary>
    <Theory>
    <InlineData("a.txt, missing.txt", "False", Nothing, "ERROR: While adding Files.")>
    <InlineData("a.txt", "True", Nothing, "ERROR: While sending mail")>
    <InlineData("a.txt", "False", "smtp", "ERROR: While loading Mail-Settings")>
    Public Sub ErrorsAreReportedAndNothingIsSent(cFileList As String, cSSL As String, cPort As String, cExpected As String)
        Using oServer = SimpleSmtpServer.Start()
            Dim oSettings As EMail = ServerSettings(oServer)
            oSettings.SSL = cSSL
            ' Nothing keeps the server's real port.
            If cPort IsNot Nothing Then oSettings.Port = cPort
            Dim oRun = RunMain(JsonConvert.SerializeObject(oSettings), JsonConvert.SerializeObject(Message(cFileList)), "a.txt")

            Assert.StartsWith(cExpected, oRun.Back)
            Assert.Equal(0, oServer.ReceivedEmailCount)
        End Using
    End Sub

    <Fact>
    Public Sub NullKeepsTheDefaultAndEmptyMeansUnused()
        Using oServer = SimpleSmtpServer.Start()
            ' This JSON is written by hand so that it can hold null and "" values and leave out
            ' keys such as Pass, which serializing an EMail object could not do.
            Dim cEMail As String = "{""Host"":""127.0.0.1"",""Port"":""" & oServer.Configuration.Port & """,""SSL"":""False"",""FromEMailName"":null,""ReplyEMailAdress"":""""}"
            Dim cMailSend As String = "{""ToEMailAdress"":""bob@shop.test"",""CCEMailAdress"":"""",""BCCEMailAdress"":"""",""Subject"":null,""FileList"":""""}"
            Dim oRun = RunMain(cEMail, cMailSend)

            Assert.Equal("OK", oRun.Back)
            Dim oMail As SmtpMessage = Assert.Single(oServer.ReceivedEmail)
            Assert.Equal({"bob@shop.test"}, Recipients(oMail))
            Assert.Equal(New MailSend().Subject, oMail.Subject)
            ' FromEMailAdress is absent and FromEMailName is null, so both sender parts must come
            ' from the EMail defaults.
            Assert.Equal("""EMail TOOL"" <sender@mailtool.example>", oMail.Headers("From"))
            Assert.Empty(oMail.ReplyToAddresses)
        End Using
    End Sub
End Class
