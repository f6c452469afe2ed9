' Stand-in for a Trac server's XML-RPC endpoint, since no Trac can be had here. It answers only
' ticket.putAttachment, the one call that the program's Attach to Trac makes: a ticket exists when
' the folder <tickets folder>/<ticket> exists, and the attachment is written into it.
' Start: TracStub.exe <listen prefix, e.g. http://localhost:8000/> <tickets folder>
Module TracStub

    Sub Main(ByVal args As String())
        Dim listener As New HttpListener
        listener.Prefixes.Add(args(0))
        listener.Start()
        Console.WriteLine("Trac stand-in listening on " & args(0) & " with the tickets in " & args(1))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim reply As XElement
            Try
                reply = Answer(XDocument.Load(context.Request.InputStream), args(1))
            Catch ex As Exception
                reply = Fault(ex.Message)
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(reply.ToString())
            context.Response.ContentType = "text/xml"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' ticket.putAttachment(ticket, filename, description, data, replace): writes the decoded data
    ''' into the ticket's folder and answers the file name.
    ''' </summary>
    Private Function Answer(ByVal request As XDocument, ByVal ticketsFolder As String) As XElement
        Dim method As String = request...<methodName>.Value
        If method <> "ticket.putAttachment" Then
            Return Fault("Method """ & method & """ not found")
        End If
        Dim values As String() = (From p In request...<param> Select p.<value>.Value).ToArray()
        Dim ticket As String = values(0)
        Dim fileName As String = values(1)
        Dim folder As String = Path.Combine(ticketsFolder, ticket)
        If Not Directory.Exists(folder) Then
            Return Fault("Ticket " & ticket & " does not exist.")
        End If
        Dim target As String = Path.Combine(folder, fileName)
        If File.Exists(target) AndAlso values(4) <> "1" Then
            Return Fault("Attachment " & fileName & " already exists in ticket " & ticket & ".")
        End If
        File.WriteAllBytes(target, Convert.FromBase64String(values(3)))
        Console.WriteLine("Ticket " & ticket & ": attached " & fileName & " (" & values(2) & ")")
        Return <methodResponse><params><param><value><string><%= fileName %></string></value></param></params></methodResponse>
    End Function

    Private Function Fault(ByVal message As String) As XElement
        Return <methodResponse><fault><value><struct>
                   <member><name>faultCode</name><value><int>1</int></value></member>
                   <member><name>faultString</name><value><string><%= message %></string></value></member>
               </struct></value></fault></methodResponse>
    End Function

End Module
