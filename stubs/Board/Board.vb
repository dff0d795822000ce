' Stand-in for the Yahoo! board server at http://messages.yahoo.co.jp, which this machine can't
' reach. "Board.exe PORT N" serves on 127.0.0.1:PORT (reached through http_proxy) EUC-JP pages
' of one topic of N messages, computed from each request: message pages (no marker for a mid
' outside 1..N), list pages (action=l, newest first, 40 a page) and the form page of
' 返信 (action=r) and このトピックに投稿 (action=p).
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Handles one connection at a time. It takes the target from the request line, skips headers up to
''' the blank line, and answers every request, whatever its method, with 200 and the page that Page
''' builds. A posted body is never read.
''' </summary>
Module Board

    Private count As Integer

    Sub Main(ByVal args() As String)
        count = CInt(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                Dim reader As New IO.StreamReader(stream, Encoding.ASCII)
                Dim target As String = reader.ReadLine().Split(" "c)(1)
                While reader.ReadLine() <> ""
                End While
                Dim body As Byte() = Encoding.GetEncoding("euc-jp").GetBytes(Page(target))
                Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf &
                    "Content-Type: text/html; charset=EUC-JP" & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

    ' The value of a query parameter of the request, "" when it has none.
    Private Function Arg(ByVal target As String, ByVal name As String) As String
        Return Regex.Match(target, "[?&]" & Regex.Escape(name) & "=([^&]*)").Groups(1).Value
    End Function

    Private Function Link(ByVal href As String, ByVal content As String) As String
        Return "<a href=""" & href & """>" & content & "</a>" & vbLf
    End Function

    Private Function Page(ByVal target As String) As String
        Dim topic As String = "/bbs?.mm=GN&board=" & Arg(target, "board") & "&tid=" & Arg(target, "tid") & "&sid=" & Arg(target, "sid")
        Dim mid As Integer = CInt(Val(Arg(target, "mid")))
        Dim html As New StringBuilder("<html><head><title>Yahoo!掲示板</title></head><body>" & vbLf)
        Select Case Arg(target, "action")
            Case "l"
                Dim start As Integer = If(Arg(target, "start") = "", count, CInt(Arg(target, "start")))
                html.Append("<table>" & vbLf)
                For k As Integer = start To Math.Max(1, start - 39) Step -1
                    html.Append("<tr><td align=center><font size=-1>" & k & "</font></td><td>" &
                                Link(topic & "&mid=" & k, "メッセージ " & k) & "</td></tr>" & vbLf)
                Next
                html.Append("</table>" & vbLf)
                If start < count Then html.Append(Link(topic & "&action=l&start=" & Math.Min(count, start + 40), "前の40件"))
                If start > 40 Then html.Append(Link(topic & "&action=l&start=" & (start - 40), "次の40件"))
            Case "r", "p"
                html.Append("<form action=""" & topic & "&mid=" & mid & """ method=post>" & vbLf &
                            "<textarea name=message></textarea>" & vbLf &
                            "<input type=submit value=キャンセル>" & vbLf & "</form>" & vbLf)
            Case Else
                html.Append(Link(topic & "&action=l", "<b>最新(" & count & ")</b>"))
                If mid < 1 OrElse mid > count Then
                    html.Append("<p>該当するメッセージはありません。</p>" & vbLf)
                Else
                    html.Append("<p>[ No." & mid & " / " & count & " ]</p><p>メッセージ " & mid & "</p>" & vbLf)
                    If mid > 1 Then html.Append(Link(topic & "&mid=" & (mid - 1), "前のメッセージ"))
                    If mid < count Then html.Append(Link(topic & "&mid=" & (mid + 1), "次のメッセージ"))
                    html.Append(Link(topic & "&mid=1", "最初から読む"))
                    html.Append(Link(topic & "&action=l", "メッセージ一覧"))
                    html.Append(Link(topic & "&action=r&mid=" & mid, "<FONT size=-1>返信</FONT>"))
                    html.Append(Link(topic & "&action=p&mid=" & mid, "<IMG alt=このトピックに投稿 src=""/i/post.gif"">"))
                    html.Append(Link(topic & "&action=m&mid=" & mid, "<IMG alt=個別の投稿 src=""/i/m.gif"">"))
                    html.Append(Link(topic & "&action=e&mid=" & mid, "<IMG alt=まとめ読み src=""/i/e.gif"">"))
                    html.Append(Link(topic & "&action=t&mid=" & mid, "<IMG alt=スレッド src=""/i/t.gif"">"))
                End If
        End Select
        Return html.Append("</body></html>" & vbLf).ToString()
    End Function

End Module
