'テストの補助：Form1 の既定のインスタンスを開き直し、テスト用のプロセスを起こす
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestHelper
    Friend ReadOnly TestDir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "memview-test")

    '新しい Form1 を開く（Load で表を作り AppView.Cnt を読む）。タイマーは止め、テストが回す
    Friend Function NewForm1() As Form1
        ' Assigning Nothing disposes the default Form1, so the next access creates a fresh one.
        ' Its Load then rebuilds the process table and rereads AppView.Cnt.
        Global.MEMView.My.MyProject.Forms.Form1 = Nothing
        Dim F As Form1 = Global.MEMView.My.MyProject.Forms.Form1
        F.Show()
        ' Load enabled the timer, so it is switched off here to let Pass drive every tick.
        F.Timer1.Enabled = False
        WGoukei = 0
        WDTime = Nothing
        Return F
    End Function

    '１回分の監視（Timer1 の Tick と同じ）
    Friend Sub Pass(ByVal F As Form1)
        ' The Tick re-enables the timer at its exit, so Pass switches it off again.
        F.Timer1_Tick(F.Timer1, EventArgs.Empty)
        F.Timer1.Enabled = False
    End Sub

    'bash の写しを Name で起こす（動き出したら空行を出す）。１行目を受けるとメモリーを増やし「ok」と答え、入力が閉じると終わる
    Friend Function StartProcess(ByVal Name As String) As System.Diagnostics.Process
        Dim WExe As String = System.IO.Path.Combine(TestDir, Name)
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(WExe))
        ' Copying bash under the test's name makes the snapshot list the process under that name.
        System.Diagnostics.Process.Start("cp", "/bin/bash " & WExe).WaitForExit()
        Dim WInfo As New System.Diagnostics.ProcessStartInfo(WExe, "-c 'echo; read a; x=$(head -c 30000000 /dev/zero | tr ""\0"" a); echo ok; read b'")
        WInfo.UseShellExecute = False
        WInfo.RedirectStandardInput = True
        WInfo.RedirectStandardOutput = True
        StartProcess = System.Diagnostics.Process.Start(WInfo)
        ' Reading the first empty line waits until the script is running.
        StartProcess.StandardOutput.ReadLine()
    End Function

    Friend Sub EndProcess(ByVal P As System.Diagnostics.Process)
        ' Closing standard input makes the pending read fail, so the script runs to its end and
        ' exits.
        P.StandardInput.Close()
        P.WaitForExit()
    End Sub

    'PID の行（ListView の列 2 が PID）
    Friend Function Rows(ByVal LV As ListView, ByVal PID As Integer) As List(Of ListViewItem)
        Rows = New List(Of ListViewItem)
        For Each WItem As ListViewItem In LV.Items
            ' Items with two or fewer subitems, such as the bare keys the rule tests add, are
            ' skipped.
            If WItem.SubItems.Count > 2 AndAlso WItem.SubItems(2).Text = CStr(PID) Then Rows.Add(WItem)
        Next
    End Function

    '表示された数字（"#,###"、空は 0）
    Friend Function Num(ByVal WItem As ListViewItem, ByVal Col As Integer) As Double
        ' Commas are stripped before Val, and a blank cell gives 0.
        Return Val(Replace(WItem.SubItems(Col).Text, ",", ""))
    End Function
End Module
