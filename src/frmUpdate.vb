Imports System.Net
Imports System.IO

''' <summary>
''' Drives a self-updater in a fixed order: read the local list file, fetch the server list, compare
''' the two, then download files one at a time. Form-level fields carry state between these steps
''' and the async download callbacks.
''' </summary>
Public Class frmUpdate
    ''' <summary>
    ''' Local list from the update file, lower-cased: names here, and the matching info text at the
    ''' same index in vfinfo1.
    ''' </summary>
    Dim vfName1(20) As String
    ''' <summary>
    ''' Server list from GetList, index-aligned with vfinfo2. FormEnd writes this list back as the
    ''' new local list.
    ''' </summary>
    Dim vfName2(20) As String
    Dim vfinfo1(20) As String
    Dim vfinfo2(20) As String
    ''' <summary>
    ''' Names chosen for download by CompareList, used in order through vPackDownN.
    ''' </summary>
    Dim vfDown(20) As String
    ''' <summary>
    ''' mi counts local entries, ni counts server entries, and ci counts files to download. mi stays
    ''' 0 when the update file is missing or empty, which makes CompareList queue everything.
    ''' </summary>
    Dim mi, ni, ci As Integer
    ''' <summary>
    ''' Index of the download in progress. FileDownloadComplete advances it and timDownGap_Tick uses
    ''' it for the next request.
    ''' </summary>
    Dim vPackDownN As Integer
    ''' <summary>
    ''' Base address that gets "exam/updatelist.aspx" and "update/&lt;name&gt;" appended. It needs
    ''' the trailing slash for plain concatenation.
    ''' </summary>
    Dim phttpAdd As String = "http://www.update-server.example/"
    Dim web As WebClient = New System.Net.WebClient
    Dim vProgram As String = "SOLBEFEN.exe"
    Dim vUpdateName As String = "update.inc"
    ''' <summary>
    ''' Fires on every close, including after failures and early returns, so the program named in
    ''' vProgram is always started from the application folder when this form goes away.
    ''' </summary>
    Private Sub frmUpdate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        web.Dispose()
        web = Nothing
        Process.Start(My.Application.Info.DirectoryPath & "\" & vProgram)
    End Sub

    Private Sub frmUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Starting a timer instead of calling UpdateStart here lets Load finish and the form paint
        ' before the blocking list download begins.
        timLoad.Enabled = True
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Sub timLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timLoad.Tick
        ' Turned off first so the update sequence runs only once.
        timLoad.Enabled = False
        UpdateStart()
    End Sub

    Private Sub UpdateStart()
        Dim xer As Boolean
        On Error GoTo ErrorPass
        '#########################################################################
        '파일이 비어 있으면 pass 안비어 있으면 배열에 집어 넣는다
        '#########################################################################
        Dim vValue As String
        Dim i As Integer
        Dim vStr As String
        Dim vStr1 As String
        Dim vStr2 As String
        ' Each line is "name info", split at the first space. For example, "Main.DLL abc-2"
        ' becomes name "main.dll" and info "abc-2".
        If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\" & vUpdateName) = True Then
            vValue = System.IO.File.ReadAllText(My.Application.Info.DirectoryPath & "\" & vUpdateName)
            If vValue <> "" Then
                ' An extra line break guarantees the last line is terminated, so InStr never
                ' returns 0 inside the loop.
                vValue = vValue & vbNewLine
                i = 0
                Do Until vValue = ""
                    vStr = Strings.Left(vValue, InStr(vValue, vbNewLine) - 1)
                    ' A blank line ends parsing, and any lines after it are ignored.
                    If vStr = "" Then Exit Do
                    vValue = Mid(vValue, InStr(vValue, vbNewLine) + 2)
                    ' A line with no space gives Left a length of -1, which raises an error and
                    ' jumps to ErrorPass.
                    vStr1 = Trim(Strings.Left(vStr, InStr(vStr, " ") - 1))
                    vStr2 = Trim(Mid(vStr, InStr(vStr, " ") + 1))
                    ' The arrays start with 21 slots (0 to 20). Past that, they grow by one slot
                    ' per line while keeping earlier entries.
                    If i > UBound(vfName1) Then ReDim Preserve vfName1(i), vfinfo1(i)
                    vfName1(i) = LCase(vStr1)
                    vfinfo1(i) = LCase(vStr2)
                    i = i + 1
                Loop
                mi = i
            End If
        End If
        '#########################################################################
        '다운로드 주소에 저장된 파일 리스트를 가져온다.
        '#########################################################################
        xer = GetList()
        System.Windows.Forms.Application.DoEvents()
        ' Each step returns False on failure, and closing the form still launches the program
        ' through FormClosing.
        If xer = False Then
            Me.Close()
            Exit Sub
        End If
        '#########################################################################
        '리스트를 비교 업데이트 할 파일 리스트를 만든다.
        '#########################################################################
        xer = CompareList()
        System.Windows.Forms.Application.DoEvents()
        If xer = False Then
            Me.Close()
            Exit Sub
        End If
        '#########################################################################
        '파일을 다운로드 한다.
        '#########################################################################
        xer = UpdateFile()
        If xer = False Then
            Me.Close()
            Exit Sub
        End If
        '#########################################################################
        '끝
        '#########################################################################
        Exit Sub
        '#########################################################################
        'ErrorPass
        '#########################################################################
ErrorPass:
        MsgBox("알수 없는 오류가 발생 했습니다. 업데이트를 종료 합니다.", vbExclamation, "업데이트 실패")
        Me.Close()
        Exit Sub
        '#########################################################################
    End Sub
    Private Function GetList() As Boolean
        Dim i As Integer
        Dim vStr1 As String
        Dim vStr2 As String
        Dim vStr3 As String
        Dim webC As New WebClient
        Dim sUrl As String
        On Error GoTo Error_pass
        '#########################################################################
        '다운로드 주소에 저장된 파일 리스트를 가져온다.
        '#########################################################################
        sUrl = "exam/updatelist.aspx"
        vStr3 = webC.DownloadString(phttpAdd & sUrl)
        webC.Dispose()
        If vStr3 = "" Then
            Return False
        End If
        ' Any Chr(15) character in the response makes the list count as failed.
        If InStr(vStr3, Chr(15)) > 0 Then
            vStr3 = Mid(vStr3, InStr(vStr3, Chr(15)) + 1)
            vStr3 = Mid(vStr3, 1, InStr(vStr3, Chr(15)) - 1)
            Return False
        End If
        ' Only the text between the first and second Chr(16) is used as the list. For example, "x"
        ' & Chr(16) & "a.dll d-1" & vbNewLine & Chr(16) yields one entry. No second marker gives
        ' Mid a length of -1, which goes to Error_pass.
        If InStr(vStr3, Chr(16)) > 0 Then
            vStr3 = Mid(vStr3, InStr(vStr3, Chr(16)) + 1)
            vStr3 = Mid(vStr3, 1, InStr(vStr3, Chr(16)) - 1)
            If vStr3 <> "" Then
                '#########################################################################
                '이제 배열에 집어 넣자
                '#########################################################################
                i = 0
                Do Until vStr3 = ""
                    ' Unlike the local file, no line break is appended here. A final line without
                    ' one makes Left fail and the whole list is rejected.
                    vStr2 = Strings.Left(vStr3, InStr(vStr3, vbNewLine) - 1)
                    If vStr2 = "" Then Exit Do
                    vStr3 = Mid(vStr3, InStr(vStr3, vbNewLine) + 2)
                    vStr1 = Trim(Strings.Left(vStr2, InStr(vStr2, " ") - 1))
                    vStr2 = Trim(Mid(vStr2, InStr(vStr2, " ") + 1))
                    ' One name resolving outside the application folder rejects the entire list,
                    ' not just that entry.
                    If Not IsInAppFolder(vStr1) Then
                        Return False
                    End If
                    If i > UBound(vfName2) Then ReDim Preserve vfName2(i), vfinfo2(i)
                    vfName2(i) = LCase(vStr1)
                    vfinfo2(i) = LCase(vStr2)
                    i = i + 1
                Loop
                ni = i
            Else
                Return False
            End If
        Else
            Return False
        End If
        ' A marker pair with only a blank first line leaves ni at 0, which is treated as failure.
        If ni < 1 Then
            Return False
        End If
        Return True
        '#########################################################################
        'ErrorPass
        '#########################################################################
Error_pass:
        webC.Dispose()
        Return False
        '#########################################################################
    End Function
    ''' <summary>
    ''' GetFullPath resolves "..", so "..\x.dll" gives a path outside the base and returns False.
    ''' "sub\x.dll" stays under the base and returns True.
    ''' </summary>
    Private Function IsInAppFolder(ByVal vName As String) As Boolean
        Dim vBase As String = Path.GetFullPath(My.Application.Info.DirectoryPath & "\")
        Dim vFull As String = Path.GetFullPath(My.Application.Info.DirectoryPath & "\" & vName)
        Return vFull.StartsWith(vBase, StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function CompareList() As Boolean
        Dim k As Integer
        Dim ss As Integer
        Dim sV As Integer
        Dim vData As String
        Dim vStr2 As String
        Dim vStr3 As String
        Dim vStr4 As String
        Dim vMatch As Integer
        On Error GoTo Error_pass
        '#########################################################################
        '리스트를 비교 업데이트 할 파일 리스트를 만든다.
        '#########################################################################
        ReDim vfDown(ni)
        '최신본이 없으면 다 다운로드 할 파일 리스트 구성
        If mi < 1 Then
            ci = ni
            For k = 0 To ni - 1
                vfDown(k) = vfName2(k)
            Next k
            Return True
        End If
        '리스트를 구성
        sV = 0
        ' vMatch records the result for each server name. 0 means no local entry, so download. 1
        ' means queued. 2 means the local copy is current, so skip.
        For k = 0 To ni - 1
            vMatch = 0
            For ss = 0 To mi - 1
                If vfName2(k) = vfName1(ss) Then
                    If vfinfo2(k) <> "" And vfinfo1(ss) <> "" Then
                        ' Info is "<date>-<version>", split at the last '-'. The left part goes to
                        ' CDate and the right part to Val, so a date that itself contains '-'
                        ' still splits correctly.
                        vStr3 = Strings.Left(vfinfo1(ss), InStrRev(vfinfo1(ss), "-") - 1) '날짜
                        vStr4 = Strings.Left(vfinfo2(k), InStrRev(vfinfo2(k), "-") - 1) '날짜
                        vStr2 = Mid(vfinfo1(ss), InStrRev(vfinfo1(ss), "-") + 1) 'Version
                        vData = Mid(vfinfo2(k), InStrRev(vfinfo2(k), "-") + 1) 'Version
                        '일년 지난 버전이면 그냥 삭제 한다.
                        If DateDiff(DateInterval.Day, CDate(DateAdd(DateInterval.Month, 12, CDate(vStr3)).ToShortDateString()), CDate(Date.Now.ToShortDateString)) > 0 Then
                            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\" & vProgram)
                            Return False
                        End If
                        If DateDiff(DateInterval.Day, CDate(DateAdd(DateInterval.Month, 12, CDate(vStr4)).ToShortDateString()), CDate(Date.Now.ToShortDateString)) > 0 Then
                            System.IO.File.Delete(My.Application.Info.DirectoryPath & "\" & vProgram)
                            Return False
                        End If
                        ' A later server date means download. An equal date falls back to versions
                        ' compared with Val, so "3" versus "10" gives 3 < 10 and the file is
                        ' queued.
                        If DateDiff(DateInterval.Day, CDate(vStr3), CDate(vStr4)) > 0 Then
                            vfDown(sV) = vfName2(k)
                            sV = sV + 1
                            vMatch = 1
                            Exit For
                        ElseIf DateDiff(DateInterval.Day, CDate(vStr3), CDate(vStr4)) = 0 Then
                            If Val(vStr2) < Val(vData) Then
                                vfDown(sV) = vfName2(k)
                                sV = sV + 1
                                vMatch = 1
                                Exit For
                            Else
                                vMatch = 2
                            End If
                        Else
                            vMatch = 2
                        End If
                    Else
                        ' An empty local info with a non-empty server info means download. This is
                        ' how files marked failed by FileDownloadComplete are fetched again on the
                        ' next run.
                        If vfinfo2(k) <> "" Then
                            vfDown(sV) = vfName2(k)
                            sV = sV + 1
                            vMatch = 1
                            Exit For
                        Else
                            vMatch = 2
                        End If
                    End If
                End If
            Next ss
            If vMatch = 0 Then
                vfDown(sV) = vfName2(k)
                sV = sV + 1
            End If
        Next k
        ci = sV
        ' Nothing newer to fetch also returns False, so UpdateStart closes the form.
        If ci < 1 Then
            Return False
        End If
        Return True
        '#########################################################################
        'ErrorPass
        '#########################################################################
Error_pass:
        Return False
        '#########################################################################
    End Function
    Private Function UpdateFile() As Boolean
        Dim j As Integer
        Dim sDownUrl As String
        Dim uDownUrl As Uri
        ' Errors are skipped from here on, so a failing statement does not stop the method from
        ' returning True.
        On Error Resume Next
        '이벤트 적용
        AddHandler web.DownloadFileCompleted, AddressOf FileDownloadComplete
        AddHandler web.DownloadProgressChanged, AddressOf FileDownloadProgress
        lblUpdate.Text = ci & " files update count finded"
        pbarEx.Maximum = ci
        pbarEx.Value = 0
        If ci < 1 Then
            Return False
        End If
        With lstDown
            .Items.Add("Now update starting...")
            .SelectedIndex = .Items.Count - 1
        End With
        System.Windows.Forms.Application.DoEvents()
        '화면 수정
        '첫 다운로드 실행
        For j = 0 To ci - 1
            '다운로드 화면 출력
            With lstDown
                .Items.Add(vfDown(j) + " file update...")
                .SelectedIndex = .Items.Count - 1
            End With
            pbarEx.Value = 1
            pbarEx2.Maximum = 100
            pbarEx2.Value = 0
            System.Windows.Forms.Application.DoEvents()
            sDownUrl = "update/" & vfDown(j)
            uDownUrl = New Uri(phttpAdd & sDownUrl)
            web.DownloadFileAsync(uDownUrl, My.Application.Info.DirectoryPath & "\" & vfDown(j))
            ' Only vfDown(0) is requested here. Each later file is started by timDownGap_Tick
            ' after the previous completion.
            Exit For
        Next j
        Return True
    End Function
    Private Sub FileDownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        '이제 한 파일 다운로드 완료 됨
        '여기서는 화면에 다운로드 체크 화면을 표시하자
        With lstDown
            If e.Error Is Nothing Then
                .Items.Add(vfDown(vPackDownN) + " file update completed")
            Else
                '실패한 파일은 정보를 비워 기록해 다음에 다시 받는다
                .Items.Add(vfDown(vPackDownN) + " file update failed")
                ' Blanking the server info makes FormEnd record this name with no info, so
                ' CompareList re-queues it next time. IndexOf finds the entry because vfDown names
                ' were copied from vfName2.
                vfinfo2(Array.IndexOf(vfName2, vfDown(vPackDownN))) = ""
            End If
            .SelectedIndex = .Items.Count - 1
        End With
        vPackDownN = vPackDownN + 1
        pbarEx.Value = vPackDownN
        ' Waits one second between finishing one file and requesting the next.
        timDownGap.Interval = 1000
        web.Dispose()
        System.Windows.Forms.Application.DoEvents()
        ' After the last file, the list is saved and the form closes. Otherwise the timer starts
        ' the download at the new vPackDownN.
        If vPackDownN >= ci Then
            timDownGap.Enabled = False
            '완료 화면 출력
            With lstDown
                .Items.Add("All files update completed")
                .SelectedIndex = .Items.Count - 1
            End With
            System.Windows.Forms.Application.DoEvents()
            FormEnd()
        Else
            timDownGap.Enabled = True
        End If
    End Sub
    Private Sub FileDownloadProgress(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        Dim flSize As Long
        Dim flHowBig As Long
        Dim flSizeStr As String
        Dim flHowBigStr As String
        pbarEx2.Value = e.ProgressPercentage
        ' The total is 0 or negative when the server sends no length, and then it is shown as
        ' "0Byte".
        flHowBig = e.TotalBytesToReceive
        flSize = e.BytesReceived
        If flSize > 0 Then
            ' Sizes of 1024 bytes or more are shown as whole kilobytes, truncated. For example,
            ' 1500 bytes shows "1KByte" and 800 bytes shows "800Byte".
            If Fix(flSize / 1024) > 0 Then
                flSize = CLng(Fix(flSize / 1024))
                flSizeStr = flSize & "KByte"
            Else
                flSizeStr = flSize & "Byte"
            End If
        Else
            flSizeStr = "0Byte"
        End If
        If flHowBig > 0 Then
            If Fix(flHowBig / 1024) > 0 Then
                flHowBig = CLng(Fix(flHowBig / 1024))
                flHowBigStr = flHowBig & "KByte"
            Else
                flHowBigStr = flHowBig & "Byte"
            End If
        Else
            flHowBigStr = "0Byte"
        End If
        lblUpdate.Text = flSizeStr & "/" & flHowBigStr
    End Sub
    Private Sub FormEnd()
        Dim vWText As String
        Dim l As Integer
        '가져온 파일 리스트를 업데이트 파일에 기록한다.
        vWText = ""
        ' Writes the full server list in the same "name info" form that UpdateStart reads,
        ' replacing the previous local list.
        For l = 0 To ni - 1
            vWText = vWText & vfName2(l) & " " & vfinfo2(l) & vbNewLine
        Next l
        System.IO.File.WriteAllText(My.Application.Info.DirectoryPath & "\" & vUpdateName, vWText)
        System.Windows.Forms.Application.DoEvents()
        Me.Close()
    End Sub
    Private Sub timDownGap_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timDownGap.Tick
        Dim uDownUrl As Uri
        Dim sDownUrl As String
        ' Disabled first so each completion starts exactly one download.
        timDownGap.Enabled = False
        sDownUrl = "update/" & vfDown(vPackDownN)
        uDownUrl = New Uri(phttpAdd & sDownUrl)
        web.DownloadFileAsync(uDownUrl, My.Application.Info.DirectoryPath & "\" & vfDown(vPackDownN))
    End Sub
End Class
