' Sends XML requests over HTTPS to one of two configured hosts and returns each reply as a string.
' Every network method picks the host URL from tmode, sets TLS 1.2, POSTs a UTF-8 body and reads
' the whole response. GetSystemTime, GetRecpno and GetRecpnoNext build the same INDEX document and
' differ only in its FUNCTIONCODE. The two upload methods forward XML built by the caller without
' changing it. No state is kept between calls, so the methods can be called in any order. Only
' WebException is turned into returned text; other exceptions reach the caller.
Imports System
Imports System.Text
Imports System.Net
Imports System.IO

''' <summary>
''' The class has no fields, and each call reads My.Settings again, so a change to a host URL
''' setting applies to the next call.
''' </summary>
Public Class UniRecp
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns fixed text without touching the network, so a caller can use it to check that the
    ''' component loads and answers.
    ''' </summary>
    Public Function showmsg() As String
        Return "dll 註冊成功"
    End Function

    ''' <summary>
    ''' Also returns fixed text and does no network work.
    ''' </summary>
    Public Function showmsg2() As String
        Return "測試訊息"
    End Function

    ''' <summary>
    ''' The result is one of three things: the raw response body on HTTP 200, the text of a
    ''' WebException, or an empty string.
    ''' </summary>
    Public Function GetSystemTime(ByVal tmode As String, ByVal SELLERID As String, ByVal POSID As String, ByVal POSSN As String) As String
        Dim realurl As String = ""
        ' Only the exact string "0" selects FirstHostUrl. Any other value, such as "1" or "",
        ' sends the request to SecondHostUrl.
        If tmode = "0" Then
            realurl = My.Settings.FirstHostUrl
        Else
            realurl = My.Settings.SecondHostUrl
        End If

        ' str stays empty unless a 200 response is read, which is why the final Return can yield
        ' "".
        Dim str As String = ""

        ' ServicePointManager is process-wide, so
        ' this replaces the protocol set for every later HTTPS connection in the host process, not
        ' just this request.
        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim strgbk As String = ""
        strgbk = "<?xml version='1.0' encoding='utf-8'?>"
        strgbk = strgbk + "<INDEX>"
        strgbk = strgbk + "<FUNCTIONCODE>Y01</FUNCTIONCODE>"
        ' Escape turns XML special characters into entities. For example, a SELLERID of "A&B" is
        ' sent as "A&amp;B", so field values cannot break the INDEX structure.
        strgbk = strgbk + "<SELLERID>" + System.Security.SecurityElement.Escape(SELLERID) + "</SELLERID>"
        strgbk = strgbk + "<POSID>" + System.Security.SecurityElement.Escape(POSID) + "</POSID>"
        strgbk = strgbk + "<POSSN>" + System.Security.SecurityElement.Escape(POSSN) + "</POSSN>"
        strgbk = strgbk + "</INDEX>"

        Try

            Dim req As HttpWebRequest = WebRequest.Create(realurl)

            ' ContentLength must be the byte count, not the character count. In UTF-8 a CJK
            ' character takes 3 bytes, so a 2-character POSID adds 6 bytes rather than 2.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(strgbk)

            req.ContentType = "application/xml; charset=UTF-8"
            req.MediaType = "application/x-www-form-urlencoded"

            req.ContentLength = byteArray.Length
            req.Method = "POST"
            ' The request is only sent once exactly ContentLength bytes have been written and the
            ' stream is closed. Writing a different number of bytes makes the request fail.
            Dim requestStream As Stream = req.GetRequestStream()

            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()


            ' GetResponse throws WebException for 4xx and 5xx statuses, so the check below only
            ' separates 200 from other non-error codes.
            Using response As HttpWebResponse = req.GetResponse()

                If response.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As Stream = response.GetResponseStream()
                    ' The default StreamReader decodes the body as UTF-8 unless a byte order mark
                    ' says otherwise.
                    str = New StreamReader(responseStream).ReadToEnd()
                    Return str

                End If
            End Using

        Catch ex As WebException
            ' Closing the error response releases its connection. The caller receives the
            ' exception's full text, including its stack trace, as a plain string. It must
            ' therefore tell this apart from a server reply itself.
            ex.Response?.Close()
            Return ex.ToString()
        End Try
        ' This is reached only when the response status was not 200 and no exception was thrown.
        Return str



    End Function

    ''' <summary>
    ''' Follows the same steps and returns the same kinds of result as GetSystemTime. The only
    ''' difference is that it sends FUNCTIONCODE A01.
    ''' </summary>
    Public Function GetRecpno(ByVal tmode As String, ByVal SELLERID As String, ByVal POSID As String, ByVal POSSN As String) As String
        Dim realurl As String = ""
        If tmode = "0" Then
            realurl = My.Settings.FirstHostUrl
        Else
            realurl = My.Settings.SecondHostUrl
        End If

        Dim str As String = ""

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim strgbk As String = ""
        strgbk = "<?xml version='1.0' encoding='utf-8'?>"
        strgbk = strgbk + "<INDEX>"
        ' This FUNCTIONCODE is the only part of the body that differs from the other two lookup
        ' methods.
        strgbk = strgbk + "<FUNCTIONCODE>A01</FUNCTIONCODE>"
        strgbk = strgbk + "<SELLERID>" + System.Security.SecurityElement.Escape(SELLERID) + "</SELLERID>"
        strgbk = strgbk + "<POSID>" + System.Security.SecurityElement.Escape(POSID) + "</POSID>"
        strgbk = strgbk + "<POSSN>" + System.Security.SecurityElement.Escape(POSSN) + "</POSSN>"
        strgbk = strgbk + "</INDEX>"

        Try

            Dim req As HttpWebRequest = WebRequest.Create(realurl)


            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(strgbk)


            req.ContentType = "application/xml; charset=UTF-8"
            req.MediaType = "application/x-www-form-urlencoded"

            req.ContentLength = byteArray.Length
            req.Method = "POST"
            Dim requestStream As Stream = req.GetRequestStream()

            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()


            Using response As HttpWebResponse = req.GetResponse()

                If response.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As Stream = response.GetResponseStream()
                    str = New StreamReader(responseStream).ReadToEnd()
                    Return str

                End If
            End Using

        Catch ex As WebException
            ex.Response?.Close()
            Return ex.ToString()
        End Try
        Return str


    End Function

    ''' <summary>
    ''' Same request flow and return rules as GetRecpno, but with FUNCTIONCODE C01.
    ''' </summary>
    Public Function GetRecpnoNext(ByVal tmode As String, ByVal SELLERID As String, ByVal POSID As String, ByVal POSSN As String) As String
        Dim realurl As String = ""
        If tmode = "0" Then
            realurl = My.Settings.FirstHostUrl
        Else
            realurl = My.Settings.SecondHostUrl
        End If

        Dim str As String = ""

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim strgbk As String = ""
        strgbk = "<?xml version='1.0' encoding='utf-8'?>"
        strgbk = strgbk + "<INDEX>"
        ' Apart from this code, the body matches the other lookups byte for byte, including the
        ' escaping.
        strgbk = strgbk + "<FUNCTIONCODE>C01</FUNCTIONCODE>"
        strgbk = strgbk + "<SELLERID>" + System.Security.SecurityElement.Escape(SELLERID) + "</SELLERID>"
        strgbk = strgbk + "<POSID>" + System.Security.SecurityElement.Escape(POSID) + "</POSID>"
        strgbk = strgbk + "<POSSN>" + System.Security.SecurityElement.Escape(POSSN) + "</POSSN>"
        strgbk = strgbk + "</INDEX>"

        Try

            Dim req As HttpWebRequest = WebRequest.Create(realurl)


            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(strgbk)


            req.ContentType = "application/xml; charset=UTF-8"
            req.MediaType = "application/x-www-form-urlencoded"

            req.ContentLength = byteArray.Length
            req.Method = "POST"
            Dim requestStream As Stream = req.GetRequestStream()

            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()


            Using response As HttpWebResponse = req.GetResponse()

                If response.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As Stream = response.GetResponseStream()
                    str = New StreamReader(responseStream).ReadToEnd()
                    Return str

                End If
            End Using

        Catch ex As WebException
            ex.Response?.Close()
            Return ex.ToString()
        End Try
        Return str


    End Function


    ''' <summary>
    ''' Posts SendXml unchanged, with no escaping or checking. The caller is responsible for
    ''' well-formed XML and for choosing the function code inside it.
    ''' </summary>
    Public Function UpRecp_or_BadRecp(ByVal tmode As String, ByVal SendXml As String) As String

        Dim realurl As String = ""
        If tmode = "0" Then
            realurl = My.Settings.FirstHostUrl
        Else
            realurl = My.Settings.SecondHostUrl
        End If

        Dim str As String = ""

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Try

            Dim req As HttpWebRequest = WebRequest.Create(realurl)

            ' If SendXml is Nothing, GetBytes throws ArgumentNullException. The Catch handles only
            ' WebException, so that error reaches the caller.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(SendXml)

            req.ContentType = "application/xml; charset=UTF-8"
            req.MediaType = "application/x-www-form-urlencoded"

            req.ContentLength = byteArray.Length
            req.Method = "POST"
            Dim requestStream As Stream = req.GetRequestStream()

            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()


            Using response As HttpWebResponse = req.GetResponse()

                If response.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As Stream = response.GetResponseStream()
                    str = New StreamReader(responseStream).ReadToEnd()
                    Return str

                End If
            End Using

        Catch ex As WebException
            ex.Response?.Close()
            Return ex.ToString()
        End Try
        ' Returns "" when the server answers with a non-error status other than 200.
        Return str

    End Function

    ''' <summary>
    ''' The body is the same as UpRecp_or_BadRecp. What the server does is decided entirely by the
    ''' XML the caller passes in.
    ''' </summary>
    Public Function UpDrecp_or_Bdrecp(ByVal tmode As String, ByVal SendXml As String) As String

        Dim realurl As String = ""
        If tmode = "0" Then
            realurl = My.Settings.FirstHostUrl
        Else
            realurl = My.Settings.SecondHostUrl
        End If

        Dim str As String = ""

        System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Try

            Dim req As HttpWebRequest = WebRequest.Create(realurl)

            ' ContentLength below comes from this encoded byte array, so a body containing
            ' multibyte characters is still sent with the correct length.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(SendXml)


            req.ContentType = "application/xml; charset=UTF-8"
            req.MediaType = "application/x-www-form-urlencoded"

            req.ContentLength = byteArray.Length
            req.Method = "POST"
            Dim requestStream As Stream = req.GetRequestStream()

            requestStream.Write(byteArray, 0, byteArray.Length)
            requestStream.Close()


            Using response As HttpWebResponse = req.GetResponse()

                If response.StatusCode = HttpStatusCode.OK Then
                    Dim responseStream As Stream = response.GetResponseStream()
                    str = New StreamReader(responseStream).ReadToEnd()
                    Return str

                End If
            End Using

        Catch ex As WebException
            ex.Response?.Close()
            Return ex.ToString()
        End Try
        ' Like the other methods, this returns an empty string for a non-200 status that did not
        ' raise an exception.
        Return str

    End Function
End Class
