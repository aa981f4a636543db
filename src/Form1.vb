Option Compare Text
Public Class Form1
    'メモリーＶＩＥＷ 主画面

    '監視するプロセスの表（GetProcesses に渡す）　０番は「変化なし」
    Public WSel() As Boolean
    ''' <summary>
    ''' WSel, WPID, WPG, WMEM, WFlg and WMSG are parallel arrays that share one index per watched
    ''' process. WReDim grows all of them together. Slot 0 is the 変化なし entry, with PID 0 and memory
    ''' 0.
    ''' </summary>
    Public WPID() As Integer
    Public WPG() As String
    Public WMEM() As Integer
    ''' <summary>
    ''' WFlg is True while the process was seen in the latest snapshot. Timer1_Tick clears it when
    ''' the process disappears, so 終了 is written for a process only once.
    ''' </summary>
    Public WFlg() As Boolean
    Public WMSG() As Boolean

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim WFile As String
        Dim WLine As String
        Dim WItem() As String
        Dim WL As Integer
        ' Any error jumps to L1, which reports it in Label1 and then leaves through L0. If the
        ' error comes before Timer1 is enabled, monitoring never starts.
        On Error GoTo L1

        '０番「変化なし」を作る
        WReDim(0, WPID, WPG, WMEM, WSel, WFlg, WMSG, "変化なし", 0, 0)
        ' Each List1 entry is the PID right-aligned in five characters, a space, then the name.
        ' For example, PID 42 gives "   42 変化なし". A six-digit PID such as 123456 is cut to
        ' "23456". List1_ItemCheck and the tests rebuild this same string to find an entry.
        List1.Items.Add(Microsoft.VisualBasic.Right("     " & WPID(0), 5) & " " & WPG(0))

        'AppView.Cnt（名前・説明・会社・パス・バージョン）を１番から読む
        ReDim APPName(0) : ReDim APPText(0) : ReDim APPConp(0) : ReDim APPPass(0) : ReDim APPVerS(0)
        WFile = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "AppView.Cnt")
        If My.Computer.FileSystem.FileExists(WFile) Then
            For Each WLine In System.IO.File.ReadAllLines(WFile)
                ' Appending four tabs guarantees at least five fields, so WItem(4) exists even on
                ' a short line. For example, "a" & vbTab & "b" splits into six items, and the last
                ' ones are empty.
                WItem = Split(WLine & vbTab & vbTab & vbTab & vbTab, vbTab)
                WL = UBound(APPName) + 1
                ReDim Preserve APPName(WL) : ReDim Preserve APPText(WL) : ReDim Preserve APPConp(WL)
                ReDim Preserve APPPass(WL) : ReDim Preserve APPVerS(WL)
                APPName(WL) = WItem(0) : APPText(WL) = WItem(1) : APPConp(WL) = WItem(2)
                APPPass(WL) = WItem(3) : APPVerS(WL) = WItem(4)
            Next
        End If
        Timer1.Enabled = True

L0:     Exit Sub
L1:     Label1.Text = "Form1_Load " & Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Sub

    '１回分の監視：スナップショットで開始・終了を表に付け、GetProcesses で行を書く
    Friend Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim WSnap, WRet, WLoc, WNew, WHProcess As Integer
        Dim WPE As PROCESSENTRY32
        Dim WPmc As PROCESS_MEMORY_COUNTERS
        Dim WName As String
        Dim WFound() As Boolean
        On Error GoTo L1

        'GetProcesses の DoEvents で次の Tick が割り込まないよう、終わるまで止める
        Timer1.Enabled = False
        ' WFound covers only the slots that existed before this tick. Processes added during the
        ' tick lie beyond it, so the end check below cannot mark them ended.
        ReDim WFound(UBound(WPID))

        WSnap = CreateToolhelp32Snapshot(TH32CS_SNAPPROCESS, 0)
        WPE.szExeFile = Space(MAX_PATH)
        ' dwSize must hold the structure size before Process32First fills it.
        WPE.dwSize = Len(WPE)
        WRet = Process32First(WSnap, WPE)
        Do While WRet <> 0
            WName = WPE.szExeFile
            ' Appending Chr(0) ensures InStr finds a terminator, so a buffer without one is kept
            ' whole.
            WName = Microsoft.VisualBasic.Left(WName, InStr(WName & Chr(0), Chr(0)) - 1)
            For WLoc = 1 To UBound(WFound)
                ' Both PID and name must match, so a reused PID under another name is treated as a
                ' new process.
                If WPID(WLoc) = WPE.th32ProcessID And WPG(WLoc) = WName Then
                    WFlg(WLoc) = True
                    WFound(WLoc) = True
                    Exit For
                End If
            Next WLoc
            ' WLoc passes UBound(WFound) only when the loop finished without Exit For, which means
            ' no existing slot matched.
            If WLoc > UBound(WFound) Then
                '新しいプロセス：今のワーキングセットを開始時のメモリーとして追加
                WPmc.cb = Len(WPmc)
                ' Resetting the size means a failed OpenProcess records 0 rather than the previous
                ' process's figure.
                WPmc.WorkingSetSize = 0
                WHProcess = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, WPE.th32ProcessID)
                If WHProcess <> 0 Then
                    GetProcessMemoryInfo(WHProcess, WPmc, WPmc.cb)
                    CloseHandle(WHProcess)
                End If
                WNew = UBound(WPID) + 1
                WReDim(WNew, WPID, WPG, WMEM, WSel, WFlg, WMSG, WName, WPE.th32ProcessID, WPmc.WorkingSetSize)
                WStart(WNew) = "開始"
                '選択は同じ名前の最初のもの、Check2 なら選択
                For WLoc = 0 To WNew
                    If WPG(WLoc) = WName Then
                        WSel(WNew) = WSel(WLoc)
                        Exit For
                    End If
                Next WLoc
                If Check2.Checked = True Then
                    WSel(WNew) = True
                End If
                List1.Items.Add(Microsoft.VisualBasic.Right("     " & WPID(WNew), 5) & " " & WPG(WNew))
            End If
            WRet = Process32Next(WSnap, WPE)
        Loop
        CloseHandle(WSnap)

        'スナップショットにないプロセスは終了
        For WLoc = 1 To UBound(WFound)
            ' Checking WFlg keeps an ended slot from being marked 終了 again on later ticks.
            If WFound(WLoc) = False And WFlg(WLoc) = True Then
                WFlg(WLoc) = False
                WStart(WLoc) = "終了"
            End If
        Next WLoc

        GetProcesses(WSel, WPID, WPG, WMEM, WFlg, WMSG, "")

' The timer is re-enabled here whether or not an error occurred.
L0:     Timer1.Enabled = True
        Exit Sub
L1:     Label1.Text = "Timer1_Tick " & Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Sub

    'List1 のチェックを、そのＰＩＤと名前の表の選択にする
    Private Sub List1_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles List1.ItemCheck
        Dim WLoc As Integer
        ' ItemCheck fires before the check state changes, so e.NewValue is used. If two slots show
        ' the same text, only the first one is updated.
        For WLoc = 0 To UBound(WPID)
            If List1.Items(e.Index) = Microsoft.VisualBasic.Right("     " & WPID(WLoc), 5) & " " & WPG(WLoc) Then
                WSel(WLoc) = (e.NewValue = CheckState.Checked)
                Exit For
            End If
        Next WLoc
    End Sub
End Class
