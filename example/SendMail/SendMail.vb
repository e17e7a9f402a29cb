''' <summary>
''' Plays a COM client's part, as VBA or VBScript would: creates MapiDotNetCOM.MapiCom by name, late
''' bound, and fills it from arguments such as to="Ann Lee &lt;ann@example.org&gt;", cc=, bcc=,
''' subject=, body= and attach=, each as often as needed, then sends it.
''' </summary>
Module SendMail

    Function Main(ByVal args() As String) As Integer
        Dim mail As Object = CreateObject("MapiDotNetCOM.MapiCom")
        Try
            For Each arg As String In args
                Dim field As String = arg.Split("="c)(0)
                Dim value As String = arg.Substring(field.Length + 1)
                Dim name As String = ""
                Dim address As String = value
                If value.EndsWith(">") AndAlso value.Contains("<") Then
                    name = value.Substring(0, value.IndexOf("<")).Trim()
                    address = value.Substring(value.IndexOf("<") + 1).TrimEnd(">"c)
                End If
                Select Case field
                    Case "to" : mail.AddToRecipient(name, address)
                    Case "cc" : mail.AddCcRecipient(name, address)
                    Case "bcc" : mail.AddBccRecipient(name, address)
                    Case "subject" : mail.Subject = value
                    Case "body" : mail.Body = value
                    Case "attach" : mail.AddAttachment(value)
                End Select
            Next
            mail.Send()
        Catch ex As MapiDotNet.MapiException
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
