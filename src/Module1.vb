' Sends one email over SMTP using positional command-line arguments. Main copies arguments one to
' ten into module-level strings and quits if any of the first seven is empty. It then builds a
' UTF-8 message, attaching a copy of the file, made in the current directory under the given name.
' The copy is deleted after the send attempt, and a result line is printed only when the tenth
' argument is exactly "Yes".
Imports System
Imports System.IO
Imports System.Net.Mail
Imports System.Net

Module Module1
    ''' <summary>
    ''' Arguments that are not supplied stay Nothing, and VB's = "" comparison treats Nothing as
    ''' equal to "", so missing ones fail the checks below.
    ''' </summary>
    Dim SmtpServer, Account, Password, FromEmail, ToEmail, Subject, Body, ShowMessage, AttachmentPath, AttachmentName As String
    Sub Main()
        ' With no arguments the array holds only the program path, so the count is 1 and nothing
        ' runs.
        If Environment.GetCommandLineArgs.Count <> 1 Then
            Dim argIndex As Integer
            ' Index 0 is the program path, so argIndex starts at 0 to skip it. Arguments are
            ' positional and must keep this order.
            For Each arg As String In Environment.GetCommandLineArgs
                Select Case argIndex
                    Case 1
                        SmtpServer = arg
                    Case 2
                        Account = arg
                    Case 3
                        Password = arg
                    Case 4
                        FromEmail = arg
                    Case 5
                        ToEmail = arg
                    Case 6
                        Subject = arg
                    Case 7
                        Body = arg
                    Case 8
                        AttachmentPath = arg
                    Case 9
                        AttachmentName = arg
                    Case 10
                        ShowMessage = arg
                End Select
                argIndex += 1
            Next
            ' A missing required argument ends the program without any output, even if ShowMessage
            ' is "Yes".
            If SmtpServer = "" Then Exit Sub
            If Account = "" Then Exit Sub
            If Password = "" Then Exit Sub
            If FromEmail = "" Then Exit Sub
            If ToEmail = "" Then Exit Sub
            If Subject = "" Then Exit Sub
            If Body = "" Then Exit Sub
            Try
                Dim SmtpClient As New SmtpClient(SmtpServer, 25)
                SmtpClient.Credentials = New NetworkCredential(Account, Password)
                Dim email As New MailMessage
                With email
                    .From = New MailAddress(FromEmail)
                    .To.Add(ToEmail)
                    .Subject = Subject
                    .Body = Body
                    .BodyEncoding = System.Text.Encoding.UTF8
                End With
                If AttachmentPath <> "" Then
                    If File.Exists(AttachmentPath) Then
                        Dim info As FileInfo = New FileInfo(AttachmentPath)
                        ' CopyTo does not overwrite, so an existing file with that name throws,
                        ' and the outer Catch reports it without sending.
                        info.CopyTo(Environment.CurrentDirectory & "\" & AttachmentName)
                        If File.Exists(Environment.CurrentDirectory & "\" & AttachmentName) Then
                            email.Attachments.Add(New Attachment(Environment.CurrentDirectory & "\" & AttachmentName))
                            email.Attachments(0).Name = AttachmentName
                        End If
                    End If
                End If
                Try
                    SmtpClient.Send(email)
                Finally
                    ' Disposing the message releases the attachment's open file, so the copy can be
                    ' deleted next, whether the send succeeded or not.
                    email.Dispose()
                    If AttachmentName <> "" AndAlso File.Exists(AttachmentPath) Then
                        If File.Exists(Environment.CurrentDirectory & "\" & AttachmentName) Then File.Delete(Environment.CurrentDirectory & "\" & AttachmentName)
                    End If
                End Try
                ' Reached only if Send returns normally, because any exception passes through the
                ' Finally to the Catch.
                If ShowMessage = "Yes" Then Console.WriteLine("Email erfolgreich verschickt")
            Catch ex As Exception
                If ShowMessage = "Yes" Then Console.WriteLine("Fehler: " & ex.Message)
            End Try
        End If
    End Sub

End Module
