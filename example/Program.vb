' Calls the UniRecp method named by the first argument with the rest of the arguments, and prints its reply.
Module Program
    Sub Main(ByVal args As String())
        Dim recp As New unirecp.UniRecp()
        Select Case args(0)
            Case "showmsg" : Console.WriteLine(recp.showmsg())
            Case "showmsg2" : Console.WriteLine(recp.showmsg2())
            Case "GetSystemTime" : Console.WriteLine(recp.GetSystemTime(args(1), args(2), args(3), args(4)))
            Case "GetRecpno" : Console.WriteLine(recp.GetRecpno(args(1), args(2), args(3), args(4)))
            Case "GetRecpnoNext" : Console.WriteLine(recp.GetRecpnoNext(args(1), args(2), args(3), args(4)))
            Case "UpRecp_or_BadRecp" : Console.WriteLine(recp.UpRecp_or_BadRecp(args(1), IO.File.ReadAllText(args(2))))
            Case "UpDrecp_or_Bdrecp" : Console.WriteLine(recp.UpDrecp_or_Bdrecp(args(1), IO.File.ReadAllText(args(2))))
            Case Else : Console.WriteLine("unknown call: " & args(0))
        End Select
    End Sub
End Module
