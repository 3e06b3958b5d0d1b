' Stand-in for the e-invoice platform's GetInvoiceXML.ashx service, which can't be reached here.
' It answers on http://127.0.0.1:PORT/ by the posted body's FUNCTIONCODE, from what it holds in memory.
Public Class InvoiceService
    Private Const Track As String = "AA"
    Private Const BlockSize As Integer = 50

    Private ReadOnly listener As New HttpListener()
    ' The current number block for each SELLERID and POSID.
    Private ReadOnly blocks As New Dictionary(Of String, Integer)
    ' How many documents of each other function code were received.
    Private ReadOnly received As New Dictionary(Of String, Integer)

    Public Sub Start(ByVal port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim reply As String
            Try
                Dim body As String = New IO.StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8).ReadToEnd()
                reply = Answer(XDocument.Parse(body))
            Catch ex As Exception When TypeOf ex Is Xml.XmlException OrElse TypeOf ex Is InvalidOperationException
                status = 400
                reply = ex.Message
            End Try
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(reply)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = If(status = 200, "application/xml; charset=utf-8", "text/plain; charset=utf-8")
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal doc As XDocument) As String
        Dim code As XElement = doc.Descendants("FUNCTIONCODE").FirstOrDefault()
        If code Is Nothing Then Throw New InvalidOperationException("The body has no FUNCTIONCODE.")
        Dim sellerId As String = CStr(doc.Descendants("SELLERID").FirstOrDefault())
        Dim posId As String = CStr(doc.Descendants("POSID").FirstOrDefault())
        Dim key As String = sellerId & vbTab & posId
        Dim reply As New XElement("INDEX", New XElement("FUNCTIONCODE", code.Value))
        Select Case code.Value
            Case "Y01"
                reply.Add(New XElement("SELLERID", sellerId), New XElement("POSID", posId),
                          New XElement("POSSN", CStr(doc.Descendants("POSSN").FirstOrDefault())),
                          New XElement("SYSTEMTIME", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss")))
            Case "A01", "C01"
                If Not blocks.ContainsKey(key) Then blocks(key) = 0
                If code.Value = "C01" Then blocks(key) += 1
                Dim first As Integer = blocks(key) * BlockSize
                reply.Add(New XElement("SELLERID", sellerId), New XElement("POSID", posId), New XElement("TRACK", Track),
                          New XElement("STARTNO", first.ToString("D8")), New XElement("ENDNO", (first + BlockSize - 1).ToString("D8")))
            Case Else
                received(code.Value) = If(received.ContainsKey(code.Value), received(code.Value), 0) + 1
                reply.Add(New XElement("RECEIVED", received(code.Value)))
        End Select
        Return "<?xml version='1.0' encoding='utf-8'?>" & reply.ToString(SaveOptions.DisableFormatting)
    End Function
End Class

Module Program
    Sub Main(ByVal args As String())
        Dim service As New InvoiceService()
        service.Start(CInt(args(0)))
        Console.WriteLine("GetInvoiceXML.ashx stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
