' Console entry point that sends a single mail described by two JSON files beside the executable
' and records the outcome in MailSendBack.txt. Main runs LoadEMailSettings, then LoadMailSend,
' then CreateMessageWithAttachment, and all three share the module fields oEMail, oMailSend and
' cBack. The loaders must run first because the sender reads both objects. A loader that finds no
' file writes the current defaults there and keeps them, so a first run both creates the two files
' and sends a test mail. FailSaveWriteAllText writes the result with a read-back check and
' retries.
Imports EMail8._0.Model
Imports Newtonsoft.Json
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime

Module Program
    Private oEMail As EMail = New EMail()
    Private oMailSend As MailSend = New MailSend()
    ''' <summary>
    ''' This is the single result text shared by the sender and Main. CreateMessageWithAttachment
    ''' sets it on every path it completes, and Main replaces it with an error for any exception
    ''' that escapes.
    ''' </summary>
    Private cBack As String = "ERROR: Loading..."

    <STAThread>
    Public Sub Main(args As String())
        Try
            LoadEMailSettings()
            LoadMailSend()

            Console.WriteLine("Send to " & oMailSend.ToEMailAdress & " with  Server " & oEMail.Host & vbCrLf)

            ' The function's return value is ignored here; the outcome is read from cBack, which
            ' the function also sets.
            CreateMessageWithAttachment()
        Catch ex As Exception
            ' Exceptions from building the message or client outside their inner Try blocks also
            ' land here, so this label covers more than loading. Examples are a malformed address,
            ' a non-numeric Port or a non-Boolean SSL value.
            cBack = "ERROR: While loading Mail-Settings - " & ex.ToString()
        End Try

        Console.WriteLine("Back: " & cBack)

        ' This file is written relative to the working directory, unlike the two settings files,
        ' which use the program folder.
        FailSaveWriteAllText("MailSendBack.txt", cBack, True)
    End Sub

    Public Function CreateMessageWithAttachment() As String
        Dim filename As String = "EMail_Send.txt"

        ' The constructor already sets From; the next line replaces it only to add the display
        ' name.
        Using oMailMessage As New MailMessage(oEMail.FromEMailAdress, oMailSend.ToEMailAdress, oMailSend.Subject, oMailSend.Body)
            oMailMessage.From = New MailAddress(oEMail.FromEMailAdress, oEMail.FromEMailName)
            If oEMail.ReplyEMailAdress.Length > 0 Then
                oMailMessage.ReplyToList.Add(oEMail.ReplyEMailAdress)
            End If

            If oMailSend.BCCEMailAdress.Length > 0 Then
                Dim BCC As New MailAddress(oMailSend.BCCEMailAdress)
                oMailMessage.Bcc.Add(BCC)
            End If
            If oMailSend.CCEMailAdress.Length > 0 Then
                Dim CC As New MailAddress(oMailSend.CCEMailAdress)
                oMailMessage.CC.Add(CC)
            End If

            ' A single bad entry aborts the whole message: the Catch returns before the SMTP
            ' client exists, and cBack carries the exception text.
            If oMailSend.FileList.Length > 0 Then
                Try
                    Dim aFileList As String() = oMailSend.FileList.Split(",")
                    For Each cFileName As String In aFileList
                        filename = Trim(cFileName)
                        ' Attachment opens the file when it is constructed; attachments added
                        ' before a failure are released when the Using block disposes the message
                        ' on return.
                        Dim data As New Attachment(filename, MediaTypeNames.Application.Octet)
                        Dim disposition As ContentDisposition = data.ContentDisposition
                        ' The file's own creation, modification and access times are copied into
                        ' the Content-Disposition header, instead of the time of sending.
                        disposition.CreationDate = File.GetCreationTime(filename)
                        disposition.ModificationDate = File.GetLastWriteTime(filename)
                        disposition.ReadDate = File.GetLastAccessTime(filename)
                        oMailMessage.Attachments.Add(data)
                        Console.WriteLine("Content disposition: " & filename)
                        Console.WriteLine(disposition.ToString())
                        Console.WriteLine("File {0}", disposition.FileName)
                        Console.WriteLine("Size {0}", disposition.Size)
                        Console.WriteLine("Creation {0}", disposition.CreationDate)
                        Console.WriteLine("Modification {0}", disposition.ModificationDate)
                        Console.WriteLine("Read {0}", disposition.ReadDate)
                        Console.WriteLine("Inline {0}", disposition.Inline)
                        Console.WriteLine("Parameters: {0}", disposition.Parameters.Count)

                        For Each d As DictionaryEntry In disposition.Parameters
                            Console.WriteLine("{0} = {1}", d.Key, d.Value)
                        Next
                    Next
                Catch ex As Exception
                    cBack = "ERROR: While adding Files. " & ex.ToString()
                    Return cBack
                End Try

            End If

            ' CInt and CBool convert the string settings into the types SmtpClient needs, so "587"
            ' and "True" become 587 and True.
            Dim client As New SmtpClient(oEMail.Host, CInt(oEMail.Port))
            client.UseDefaultCredentials = False
            client.Credentials = New NetworkCredential(oEMail.User, oEMail.Pass)
            client.EnableSsl = CBool(oEMail.SSL)

            ' This sets the allowed TLS versions for the whole process, and it must come before
            ' Send to affect the connection.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls13

            Try
                client.Send(oMailMessage)
                cBack = "OK"
            Catch ex As Exception
                Console.WriteLine("Exception caught in CreateMessageWithAttachment(): {0}", ex.ToString())
                cBack = "ERROR: While sending mail - " & ex.ToString()
                ' Send may wrap the underlying network or authentication cause in InnerException,
                ' so appending it keeps that detail in the result file.
                If ex.InnerException IsNot Nothing Then
                    cBack = cBack & vbCrLf & "Inner Exception: " & ex.InnerException.ToString()
                End If
            End Try
            client.Dispose()
        End Using

        Return cBack
    End Function

    ''' <summary>
    ''' Reads EMail_Send.txt from the program folder into oEMail, replacing the defaulted instance.
    ''' When the file is missing, it writes the defaults out and leaves oEMail as constructed.
    ''' </summary>
    Public Sub LoadEMailSettings()
        Dim cPath As String = AppContext.BaseDirectory
        Dim cPathFileName As String = cPath & "EMail_Send.txt"

        If File.Exists(cPathFileName) = True Then
            Dim cJSon As String = File.ReadAllText(cPathFileName)

            oEMail = JsonConvert.DeserializeObject(Of EMail)(cJSon)

            Console.WriteLine("EMail_Send.txt loaded:" & vbCrLf & cPathFileName & vbCrLf)
            ' A second, separate instance is deserialized so that masking Pass for the console
            ' leaves oEMail's password intact; if the JSON yields Nothing, the raw text is printed
            ' instead.
            Dim oShow As EMail = JsonConvert.DeserializeObject(Of EMail)(cJSon)
            If oShow IsNot Nothing Then oShow.Pass = "*****"
            Console.WriteLine(If(oShow Is Nothing, cJSon, JsonConvert.SerializeObject(oShow)) & vbCrLf)
        Else
            'Create EMailDefault Config
            Dim cJSon As String = JsonConvert.SerializeObject(oEMail)

            FailSaveWriteAllText(cPathFileName, cJSon, True)
            Console.WriteLine("Default EMail saved:" & cPathFileName)
        End If
    End Sub

    ''' <summary>
    ''' Follows the same pattern for MailSend.txt, except that the JSON is echoed unmasked, since it
    ''' holds no password.
    ''' </summary>
    Public Sub LoadMailSend()
        Dim cPath As String = AppContext.BaseDirectory
        Dim cPathFileName As String = cPath & "MailSend.txt"

        If File.Exists(cPathFileName) = True Then
            Dim cJSon As String = File.ReadAllText(cPathFileName)

            oMailSend = JsonConvert.DeserializeObject(Of MailSend)(cJSon)

            Console.WriteLine("MailSend.txt loaded:" & vbCrLf & cPathFileName & vbCrLf)
            Console.WriteLine(cJSon & vbCrLf)
        Else
            'Create EMailDefault Config
            Dim cJSon As String = JsonConvert.SerializeObject(oMailSend)

            FailSaveWriteAllText(cPathFileName, cJSon, True)
            Console.WriteLine("Default MailSend saved:" & cPathFileName)
        End If
    End Sub

    ''' <summary>
    ''' Writes the text and counts it as done only when reading the file back yields the same
    ''' string, returning True then. After the exception retries run out, the last parameter decides
    ''' whether one more write is tried.
    ''' </summary>
    Public Function FailSaveWriteAllText(cPathFileName As String, cInhalt As String, Optional lMessageBoxOnError As Boolean = True) As Boolean
        Dim lBack As Boolean = False

        ' Each write that throws uses one of 10 retries with a 200 ms pause. The eleventh
        ' consecutive exception, about 2 seconds in, therefore leaves through the branches below.
        Dim nCounter As Integer = 10
        Dim lOK As Boolean = False

        While lOK = False
            Try
                File.WriteAllText(cPathFileName, cInhalt)
                ' File length is in bytes and Len counts characters, and UTF-8 never needs fewer
                ' bytes than characters, so a shorter file means a truncated write; for example,
                ' "OK" must yield at least 2 bytes.
                If New FileInfo(cPathFileName).Length >= Len(cInhalt) Then
                    If File.ReadAllText(cPathFileName) = cInhalt Then
                        lOK = True
                        Exit While
                    End If
                End If

                ' A file that failed the read-back check is deleted, and the write is repeated
                ' after a pause.
                If File.Exists(cPathFileName) Then
                    File.Delete(cPathFileName)
                End If

                Threading.Thread.Sleep(200)

            Catch ex As Exception
                If nCounter > 0 Then
                    nCounter -= 1
                    Threading.Thread.Sleep(200)
                ElseIf lMessageBoxOnError = False Then
                    Return lBack
                Else
                    Dim cMessage As String = "Fehler beim Schreiben der Datei" & vbCrLf & cPathFileName & vbCrLf & vbCrLf & "Nochmals versuchen?"

                    cMessage &= vbCrLf & vbCrLf & "EX: " & ex.Message
                    If ex.InnerException IsNot Nothing Then
                        cMessage &= vbCrLf & vbCrLf & "InnerEX: " & ex.InnerException.Message
                    End If

                    ' This is one last write with a read-back check: success sets lOK and leaves
                    ' the loop to return True, while a mismatch or an exception returns False.
                    Try
                        File.WriteAllText(cPathFileName, cInhalt)
                        If File.ReadAllText(cPathFileName) = cInhalt Then
                            lOK = True
                            Exit While
                        End If

                        Return lBack
                    Catch ex1 As Exception
                        Return lBack
                    End Try
                End If
            End Try
        End While

        Return lOK
    End Function
End Module
