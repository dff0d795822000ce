' Turns global keyboard shortcuts into link clicks and page jumps in the foreground Internet
' Explorer window while it shows a message-board page. Form1_Load registers each key through the
' RegisterHotKey wrapper, which fills that key's id field and LParam field. Form1_Closing uses the
' id to unregister the key, and WndProc uses the LParam to recognise a press. WndProc turns a
' recognised WM_HOTKEY into an actionPair for メイン処理, which finds the browser and checks its URL
' and busy state. It then calls a dedicated handler or clicks a matching element, and problems are
' reported through MsgBox2.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Form1

#Region "Win32API"

    <DllImport("user32.dll")> _
    Public Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' With Nothing as the class name it finds a top-level window by its exact caption; MsgBox2 and
    ''' 指定Noの記事を表示 take a nonzero result to mean their dialog is already open.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> _
    Public Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

#End Region

#Region "オープンされているウィンドウのタイトルのリストを取得する"
    Public Declare Function GetForegroundWindow Lib "user32" () As Integer
#End Region


#Region "ホットキー設定コード"

    Private Const MOD_ALT As Byte = 1
    Private Const MOD_CONTROL As Byte = 2
    Private Const MOD_SHIFT As Byte = 4

    <DllImport("user32")> _
    Private Shared Function RegisterHotKey(ByVal hWnd As IntPtr, _
            ByVal id As Integer, _
            ByVal fsModifier As Integer, _
            ByVal vk As Integer) As Integer
    End Function

    <DllImport("user32")> _
    Private Shared Function UnregisterHotKey(ByVal hWnd As IntPtr, _
            ByVal id As Integer) As Integer
    End Function

    <Flags()> _
Private Enum KeyModifiers
        None = 0
        Alt = 1
        Control = 2
        Shift = 4
    End Enum

    ''' <summary>
    ''' actionName is shown in failure messages and is what メイン処理 compares to pick the special
    ''' cases; actionPattern is a regex for a link's inner HTML, left empty where that test is never
    ''' reached.
    ''' </summary>
    Private Structure actionPair
        Public actionName As String
        Public actionPattern As String
    End Structure

    ''' <summary>
    ''' The last id given out; each registered hotkey takes the next one.
    ''' </summary>
    Private lastHotKeyId As Integer

    ''' <summary>
    ''' Registers key with modifier under an id of its own, and gives back that id and the LParam
    ''' that the key's WM_HOTKEY carries: the key in the high word, the modifiers in the low word.
    ''' </summary>
    Private Sub RegisterHotKey(ByVal hWnd As IntPtr, ByVal key As Keys, ByVal modifier As KeyModifiers, _
            ByRef id As Integer, ByRef lParam As IntPtr)
        lastHotKeyId += 1
        id = lastHotKeyId
        RegisterHotKey(hWnd, id, modifier, key)
        ' For Ctrl+Right, Keys.Right is 39 (&H27) and Control is 2, giving &H270002; WndProc
        ' compares incoming LParams with this exact value.
        lParam = New IntPtr((key << 16) Or modifier)
    End Sub

#End Region

    Private idRight As Integer
    Private lParamRight As IntPtr
    Private idLeft As Integer
    Private lParamLeft As IntPtr
    Private idUp As Integer
    Private lParamUp As IntPtr
    Private idDown As Integer
    Private lParamDown As IntPtr
    Private idEnter As Integer
    Private lParamEnter As IntPtr
    Private idEnter2 As Integer
    Private lParamEnter2 As IntPtr
    Private idSpace As Integer
    Private lParamSpace As IntPtr
    Private idInsert As Integer
    Private lParamInsert As IntPtr
    Private idBackspace As Integer
    Private lParamBackspace As IntPtr
    Private idF1 As Integer
    Private lParamF1 As IntPtr
    Private idF2 As Integer
    Private lParamF2 As IntPtr
    Private idF3 As Integer
    Private lParamF3 As IntPtr
    Private idN As Integer
    Private lParamN As IntPtr
    Private idS As Integer
    Private lParamS As IntPtr
    Private idM As Integer
    Private lParamM As IntPtr

    Private gUrlRoot As String = "http://messages.yahoo.co.jp"

    ''' <summary>
    ''' The checks run in order and the first matching LParam jumps to ACTION_DEFINED; only messages
    ''' matching none of them reach the base WndProc, so a handled hotkey is not passed on.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        Dim action As actionPair

        ' &H312 is WM_HOTKEY; the key is told apart by LParam (key and modifiers), not by the
        ' registration id carried in WParam.
        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamRight) Then
                action.actionName = "「次のメッセージ」または「次の40件」または「次の5件」"
                ' メイン処理 wraps this in ^\s* and \s*$, so the link's whole inner HTML must be one of
                ' the three texts.
                action.actionPattern = "(次のメッセージ|次の40件|次の5件)"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamLeft) Then
                action.actionName = "「前のメッセージ」または「前の40件」または「前の5件」"
                action.actionPattern = "(前のメッセージ|前の40件|前の5件)"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamUp) Then
                action.actionName = "「最新」"
                ' Empty because 「最新」 is dispatched by name in メイン処理 before any link pattern is
                ' used; the same holds for 「指定No」 and 「キャンセル」.
                action.actionPattern = ""
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamDown) Then
                action.actionName = "「最初から読む」"
                action.actionPattern = "最初から読む"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamSpace) Then
                action.actionName = "「メッセージ一覧」"
                action.actionPattern = "メッセージ一覧"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamInsert) Then
                action.actionName = "「指定No」"
                action.actionPattern = ""
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamEnter) Then
                action.actionName = "「返信」"
                ' Tested on raw inner HTML, so 返信 must sit between a > and a <, that is inside a
                ' nested element with markup on both sides.
                action.actionPattern = "^.+>返信<.+$"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamEnter2) Then
                action.actionName = "「このトピックに投稿」"
                action.actionPattern = "^.+ alt=このトピックに投稿.*$"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamBackspace) Then
                action.actionName = "「キャンセル」"
                action.actionPattern = ""
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamF1) Then
                action.actionName = "「個別の投稿」"
                action.actionPattern = "^.+ alt=個別の投稿.*$"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamF2) Then
                action.actionName = "「まとめ読み」"
                action.actionPattern = "^.+ alt=まとめ読み.*$"
                GoTo ACTION_DEFINED
            End If
        End If

        If m.Msg = &H312 Then
            If m.LParam.Equals(lParamF3) Then
                action.actionName = "「スレッド」"
                action.actionPattern = "^.+ alt=スレッド.*$"
                GoTo ACTION_DEFINED
            End If
        End If

        MyBase.WndProc(m)
        Return

ACTION_DEFINED:
        メイン処理(action)
    End Sub

    Private Function URLチェック(ByVal ie As SHDocVw.InternetExplorer) As Boolean

        If ie.LocationURL.ToLower.Contains("yahoo.co.jp/bbs?") Then
            Return True
        End If

        MsgBox2("ヤフーの掲示板ではないのでは？（＾＾；")
        Return False
    End Function

    ''' <summary>
    ''' This is a separate request from IE's, so the result is the server's current copy rather than
    ''' the page on screen. The body is always decoded as EUC-JP, whatever the response declares.
    ''' An error status or a failed connection leaves htmlSrc empty, so the caller reports that it
    ''' found nothing.
    ''' </summary>
    Private Sub HTMLソースを取得(ByVal curURL As String, ByRef htmlSrc As String)
        ' HTMLを取得するHttpWebRequestオブジェクト
        Dim request As System.Net.WebRequest = _
            System.Net.WebRequest.Create(curURL)
        ' サーバーからの応答を受信するためのHttpWebResponseオブジェクト
        Dim response As System.Net.WebResponse
        Try
            response = request.GetResponse()
        Catch ex As System.Net.WebException
            htmlSrc = ""
            Return
        End Try

        '文字コードを指定する
        Dim enc As System.Text.Encoding = _
            System.Text.Encoding.GetEncoding("euc-jp")

        '応答データを受信するためのストリームを取得
        Dim stream As System.IO.Stream = response.GetResponseStream()
        '受信して表示
        Dim reader As System.IO.StreamReader = New System.IO.StreamReader(stream, enc)
        htmlSrc = reader.ReadToEnd()

        '閉じる
        reader.Close()
    End Sub

    ''' <summary>
    ''' Works in three steps: asks for a number with the inputNo dialog, rebuilds the current thread
    ''' URL to point at that message, then fetches it and navigates only if the page shows the
    ''' expected No. marker.
    ''' </summary>
    Private Sub 指定Noの記事を表示(ByVal ie As SHDocVw.InternetExplorer)

        If Not ie.LocationURL.ToLower.StartsWith(gUrlRoot + "/bbs?") Then
            MsgBox2("この画面からは記事Noを指定できません。")
            Return
        End If

        Dim myCaption As String = "記事Noを入力"
        ' The caption is set first so FindWindow can find the dialog by it. Because ShowDialog
        ' keeps pumping messages, the hotkey can arrive again while the dialog is open; that case
        ' lands in the Else branch and only brings the dialog forward.
        inputNo.Text = myCaption

        Dim openWindow As IntPtr = FindWindow(Nothing, myCaption)

        If openWindow.Equals(IntPtr.Zero) Then

            Dim result As DialogResult = inputNo.ShowDialog()
            If result <> DialogResult.OK Then
                ' Disposing the default instance makes the next use of inputNo create a fresh form
                ' with an empty box.
                inputNo.Dispose()
                Return
            End If

            Dim num As String = inputNo.TextBox1.Text
            inputNo.Dispose()

            Dim currentLocationURL As String = ie.LocationURL
            Dim newLocationURL As String

            ' The base keeps everything before the first &. For a URL ending
            ' ?x=1&board=B&tid=T&sid=S&m=t and the input 42, the result ends
            ' ?x=1&board=B&tid=T&sid=S&action=m&mid=42; other parameters are dropped, and the
            ' three kept ones follow in this fixed order.
            Dim baseURL As String = Regex.Replace(currentLocationURL, "&.+$", "")
            ' Each match carries its leading & and ends before the next &, so it is appended as it
            ' stands.
            Dim boardMatch As Match = Regex.Match(currentLocationURL, "&board=[^&]+")
            If Not boardMatch.Success Then
                MsgBox("URL に &board= が存在しません。", MsgBoxStyle.Exclamation)
                Return
            End If

            Dim tidMatch As Match = Regex.Match(currentLocationURL, "&tid=[^&]+")
            If Not tidMatch.Success Then
                MsgBox("URL に &tid= が存在しません。", MsgBoxStyle.Exclamation)
                Return
            End If

            Dim sidMatch As Match = Regex.Match(currentLocationURL, "&sid=[^&]+")
            If Not sidMatch.Success Then
                MsgBox("URL に &sid= が存在しません。", MsgBoxStyle.Exclamation)
                Return
            End If

            newLocationURL = baseURL + _
                              boardMatch.ToString + _
                              tidMatch.ToString + _
                              sidMatch.ToString + _
                              "&action=m&mid=" + _
                              num

            Dim html As String = ""
            HTMLソースを取得(newLocationURL, html)

            ' A failed fetch leaves html empty and so fails this test too. For input 42 the page
            ' must show text such as [ No.42 / 1500 ], with any total.
            Dim noPattern As String = "\[ No\." + num + " / [0-9]+ \]"

            If Regex.IsMatch(html, noPattern) Then
                ie.Navigate(newLocationURL)
            Else
                MsgBox2("No." + num + " の記事は存在しません。")
                Return
            End If

        Else
            inputNo.Activate()
            Return
        End If
    End Sub

    Private Sub カーソル移動(ByVal ie As SHDocVw.InternetExplorer, ByVal dest As String)
    End Sub

    ''' <summary>
    ''' Uses two fetches of server HTML. The current page yields the link to the newest list, and
    ''' that list yields the link of its first numbered row, which the browser is then sent to.
    ''' </summary>
    Private Sub 最新の記事を表示(ByVal ie As SHDocVw.InternetExplorer)

        Dim currentLocationURL As String = ie.LocationURL
        Dim html As String = ""
        HTMLソースを取得(currentLocationURL, html)

        ' <a href="/bbs?.mm=LN16586&sid=1908368&norefer=1&m=t&r=165863178"><b>最新(3)</b></a>
        Dim saisinMatch As Match = Regex.Match(html, "<a href=""(/bbs\?\.mm=[^""]+)""><b>[^<>]+</b></a>")
        If saisinMatch.Success Then
            ' 最後のメッセージの URL を取得
            currentLocationURL = gUrlRoot + saisinMatch.Groups(1).ToString()
            HTMLソースを取得(currentLocationURL, html)
        Else
            MsgBox("初期画面のソースの取得に失敗しました。", MsgBoxStyle.Exclamation)
            Return
        End If

        ' 記事一覧の最後の記事の URL を取得
        Dim lastMessageMatch As Match = Regex.Match(html, "<tr><td align=center><font size=-1>[0-9]+</font></td><td><a href=""([^""]+)"">")
        If lastMessageMatch.Success Then
            ' 最後のメッセージに移動
            ie.Navigate(gUrlRoot + lastMessageMatch.Groups(1).ToString)
        Else
            MsgBox2("最後のメッセージの URL を取得できませんでした。")
            Return
        End If

    End Sub

    ''' <summary>
    ''' Stops with a message when no foreground IE window is found or its URL fails URLチェック. It then
    ''' hands 「指定No」 and 「最新」 to their own methods and handles 「キャンセル」 by clicking a submit button.
    ''' For every other action it clicks the first link whose inner HTML fits the pattern.
    ''' </summary>
    Private Sub メイン処理(ByVal action As actionPair)

        Dim ie As SHDocVw.InternetExplorer = アクティブなIEを取得する()
        If ie Is Nothing Then
            MsgBox2("IE で Yahoo 掲示板を開いてください。")
            Return
        End If

        If Not URLチェック(ie) Then
            Return
        End If

        ' A busy browser drops the key silently, with no message, so a press during page loading
        ' does nothing.
        If ie.Busy Then
            Return
        End If

        ' 「指定Noの記事を表示」は別処理とする
        If action.actionName = "「指定No」" Then
            指定Noの記事を表示(ie)
            Return
        End If

        ' 「最新の記事を表示」は別処理とする
        If action.actionName = "「最新」" Then
            最新の記事を表示(ie)
            Return
        End If

        If action.actionName = "「キャンセル」" Then
            Dim hdoc As mshtml.HTMLDocument = ie.Document
            Dim allTags As mshtml.IHTMLElementCollection = hdoc.getElementsByTagName("input")
            Dim element As mshtml.IHTMLElement

            For Each element In allTags
                If element.getAttribute("type") IsNot Nothing AndAlso _
                    element.getAttribute("type").ToString = "submit" AndAlso _
                    element.getAttribute("value").ToString = "キャンセル" Then
                    element.click()
                    Return
                End If
            Next
            MsgBox2("「キャンセル」 をクリックできませんでした。")
            Return
        End If

        Dim doc As mshtml.HTMLDocument = ie.Document
        'すべてのaタグの集合を取得する
        Dim allAnchers As mshtml.IHTMLElementCollection = doc.getElementsByTagName("a")
        Dim el As mshtml.IHTMLElement

        For Each el In allAnchers
            If el.innerHTML Is Nothing Then
            Else
                ' Matching ignores case and must cover the whole inner HTML apart from surrounding
                ' whitespace; for the Ctrl+Right action a link reading ' 次の40件 ' qualifies, while
                ' '次の40件へ' does not.
                If Regex.IsMatch(el.innerHTML, "^\s*" + action.actionPattern + "\s*$", RegexOptions.IgnoreCase) Then
                    'カーソルのある位置を変更する（慣性の関係上、クリックの後でないとキーが有効にならない）
                    el.click()
                    Return
                End If
            End If
        Next
        MsgBox2(action.actionName + " をクリックできませんでした。")
        Return
    End Sub

    ''' <summary>
    ''' Walks the Shell.Application window collection and returns the first entry whose HWND equals
    ''' the foreground window; Nothing means the window in front is not one of these.
    ''' </summary>
    Private Function アクティブなIEを取得する() As SHDocVw.InternetExplorer

        Dim h As Integer
        h = GetForegroundWindow()

        Dim objShell As Object = CreateObject("Shell.Application")
        Dim objWindows As Object = objShell.Windows

        Dim ie As SHDocVw.InternetExplorer

        For Each ie In objWindows

            If h = ie.HWND Then
                Return ie
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Beeps in both cases. If a window with this caption already exists, it is left as it is and
    ''' only activated, so the new text is not shown. Otherwise the form gets the caption and text
    ''' and is shown modally.
    ''' </summary>
    Private Sub MsgBox2(ByVal msg As String)
        Dim myCaption As String = "YBKO message"

        Dim openWindow As IntPtr = FindWindow(Nothing, myCaption)

        If openWindow.Equals(IntPtr.Zero) Then
            Beep()
            MsgBoxForm.Text = myCaption
            MsgBoxForm.KeyPreview = True
            MsgBoxForm.Label1.Text = msg
            MsgBoxForm.ShowDialog()
        Else
            Beep()
            MsgBoxForm.Activate()
        End If
        Return

    End Sub

#Region "YBKO"

    ''' <summary>
    ''' Registers twelve keys on the form's handle, taking ids 1 to 12 in this order.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.RegisterHotKey(Me.Handle, Keys.Right, KeyModifiers.Control, idRight, lParamRight)
        Me.RegisterHotKey(Me.Handle, Keys.Left, KeyModifiers.Control, idLeft, lParamLeft)
        Me.RegisterHotKey(Me.Handle, Keys.Up, KeyModifiers.Control, idUp, lParamUp)
        Me.RegisterHotKey(Me.Handle, Keys.Down, KeyModifiers.Control, idDown, lParamDown)
        Me.RegisterHotKey(Me.Handle, Keys.Enter, KeyModifiers.Control, idEnter, lParamEnter)
        ' Same key as the line above with Shift added; the LParams are &HD0002 and &HD0006, so
        ' WndProc tells them apart.
        Me.RegisterHotKey(Me.Handle, Keys.Enter, KeyModifiers.Control Or KeyModifiers.Shift, idEnter2, lParamEnter2)
        Me.RegisterHotKey(Me.Handle, Keys.Space, KeyModifiers.Control, idSpace, lParamSpace)
        Me.RegisterHotKey(Me.Handle, Keys.Insert, KeyModifiers.Control, idInsert, lParamInsert)
        Me.RegisterHotKey(Me.Handle, Keys.Back, KeyModifiers.Control, idBackspace, lParamBackspace)

        ' No modifier, so while registered, F1 to F3 pressed in any program come to this form
        ' instead.
        Me.RegisterHotKey(Me.Handle, Keys.F1, KeyModifiers.None, idF1, lParamF1)
        Me.RegisterHotKey(Me.Handle, Keys.F2, KeyModifiers.None, idF2, lParamF2)
        Me.RegisterHotKey(Me.Handle, Keys.F3, KeyModifiers.None, idF3, lParamF3)

    End Sub

    ''' <summary>
    ''' Releases each key registered in Form1_Load by its stored id; it needs the same handle, so it
    ''' runs on Closing while the window still exists.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, _
    ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Call UnregisterHotKey(Me.Handle, idRight)
        Call UnregisterHotKey(Me.Handle, idLeft)
        Call UnregisterHotKey(Me.Handle, idUp)
        Call UnregisterHotKey(Me.Handle, idDown)
        Call UnregisterHotKey(Me.Handle, idEnter)
        Call UnregisterHotKey(Me.Handle, idEnter2)
        Call UnregisterHotKey(Me.Handle, idSpace)
        Call UnregisterHotKey(Me.Handle, idInsert)
        Call UnregisterHotKey(Me.Handle, idBackspace)

        Call UnregisterHotKey(Me.Handle, idF1)
        Call UnregisterHotKey(Me.Handle, idF2)
        Call UnregisterHotKey(Me.Handle, idF3)

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Dispose()
    End Sub

#End Region

End Class
