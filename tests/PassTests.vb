'Form1 の監視（Timer1 の１回分）と Module1 を、プログラムと同じつなぎ方で通すテスト
Public Class PassTests

    <Fact>
    Public Sub StartedProcessGetsStartRowAndList1Line()
        Dim F As Form1 = NewForm1()
        ' The first Pass records the processes already running, so the two started next count as
        ' new in the second Pass.
        Pass(F)
        Dim P = StartProcess("memview-start")
        'MAX_PATH を超えるパスも、GetModuleFileNameExA は PG2 の中に書き、行は「開始」になる
        Dim PLong = StartProcess(StrDup(100, "d") & "/" & StrDup(100, "e") & "/" & StrDup(100, "f") & "/" & StrDup(100, "g") & "/memview-long")
        Pass(F)
        ' Rows picks the items whose column 2 equals the PID. Column 5 holds the status.
        Dim WRows = Rows(F.ListView2, P.Id)
        Dim WLong = Rows(F.ListView2, PLong.Id)
        EndProcess(P)
        EndProcess(PLong)
        Assert.Equal(1, WRows.Count)
        Assert.Equal("開始", WRows(0).SubItems(5).Text)
        Assert.Contains(Microsoft.VisualBasic.Right("     " & P.Id, 5) & " memview-start", F.List1.Items.Cast(Of String))
        Assert.Equal("開始", WLong.Single().SubItems(5).Text)
    End Sub

    <Fact>
    Public Sub MemoryGrowthGivesIncreaseRowWithChangeAndTotal()
        Dim F As Form1 = NewForm1()
        ' The process starts before the first Pass, so its start row is written then. The growth
        ' row comes in the second Pass.
        Dim P = StartProcess("memview-grow")
        Pass(F)
        P.StandardInput.WriteLine()
        ' Waiting for "ok" makes sure the 30,000,000-byte string has been built before the second
        ' Pass measures the process.
        P.StandardOutput.ReadLine()
        Pass(F)
        Dim WRow = Rows(F.ListView2, P.Id).Last()
        Dim WPrev = F.ListView2.Items(WRow.Index - 1)
        EndProcess(P)
        Assert.Equal("増", WRow.SubItems(5).Text)
        ' Column 6 is column 4 minus column 3, meaning new memory minus old memory. Column 7 is
        ' the previous row's total plus that change, which assumes no other row was written in
        ' between.
        Assert.Equal(Num(WRow, 4) - Num(WRow, 3), Num(WRow, 6))
        Assert.True(Num(WRow, 6) > 10000000)
        Assert.Equal(Num(WPrev, 7) + Num(WRow, 6), Num(WRow, 7))
    End Sub

    <Fact>
    Public Sub EndedProcessGetsOneEndRowAndLeavesTheTotal()
        Dim F As Form1 = NewForm1()
        Dim P = StartProcess("memview-end")
        Pass(F)
        EndProcess(P)
        ' The extra Pass checks that an ended process produces no further rows, leaving exactly
        ' the start row and the end row.
        Pass(F)
        Pass(F)
        Dim WRows = Rows(F.ListView2, P.Id)
        Assert.Equal(2, WRows.Count)
        Dim WRow = WRows(1)
        Dim WPrev = F.ListView2.Items(WRow.Index - 1)
        Assert.Equal("終了", WRow.SubItems(5).Text)
        Assert.Equal("", WRow.SubItems(4).Text)
        Assert.True(Num(WRow, 3) > 0)
        ' The end row blanks the new-memory column, keeps the last memory in column 3, and lowers
        ' the running total by that amount.
        Assert.Equal(Num(WPrev, 7) - Num(WRow, 3), Num(WRow, 7))
    End Sub

    <Fact>
    Public Sub CheckedProcessRowsReachListView1()
        Dim F As Form1 = NewForm1()
        Dim P = StartProcess("memview-check")
        Pass(F)
        ' Checking the List1 entry sets WSel through List1_ItemCheck. The start row came before
        ' the selection, so only the end row reaches ListView1.
        F.List1.SetItemChecked(F.List1.Items.IndexOf(Microsoft.VisualBasic.Right("     " & P.Id, 5) & " memview-check"), True)
        EndProcess(P)
        Pass(F)
        Dim WRows = Rows(F.ListView1, P.Id)
        Assert.Equal(1, WRows.Count)
        Assert.Equal("終了", WRows(0).SubItems(5).Text)
    End Sub

    <Fact>
    Public Sub Check3GivesNoChangeRowForPassWithoutChange()
        Dim F As Form1 = NewForm1()
        F.Check3.Checked = True
        'Load の直後の表（０番だけ）では、どのプロセスも変化を書かない
        GetProcesses(F.WSel, F.WPID, F.WPG, F.WMEM, F.WFlg, F.WMSG, "")
        Assert.Equal(1, F.ListView2.Items.Count)
        Assert.Equal("変化なし", F.ListView2.Items(0).SubItems(1).Text)
        Assert.Equal(28, F.ListView2.Items(0).SubItems.Count)
    End Sub

    <Fact>
    Public Sub RowCarriesWindowTitleAndAppViewCntByName()
        Dim F As Form1 = NewForm1()
        Dim P = StartProcess("sleep")
        Pass(F)
        ' The test runner's own process row carries a window title containing the form's caption
        ' in column 24.
        Dim WOwn = Rows(F.ListView2, System.Diagnostics.Process.GetCurrentProcess().Id)
        Dim WSleep = Rows(F.ListView2, P.Id)
        EndProcess(P)
        Assert.Contains("メモリーＶＩＥＷ", WOwn(0).SubItems(24).Text)
        Assert.Equal("\usr\bin\sleep", WSleep(0).SubItems(1).Text)
        ' Column 25 for sleep comes from the AppView.Cnt entry matched by name.
        Assert.Equal("一時停止（指定の秒数だけ待つ）", WSleep(0).SubItems(25).Text)
    End Sub

    <Fact>
    Public Sub EndRowsTakeTheColourOfTheirProgramInformation()
        Dim F As Form1 = NewForm1()
        Dim WRed = StartProcess("memview-red")
        Dim WPink = StartProcess("memview-pink")
        Dim WGreen = StartProcess("memview-green")
        Pass(F)
        '説明のない AppView.Cnt の行
        Dim WL As Integer = UBound(APPName) + 1
        ReDim Preserve APPName(WL) : ReDim Preserve APPText(WL) : ReDim Preserve APPConp(WL)
        ReDim Preserve APPPass(WL) : ReDim Preserve APPVerS(WL)
        APPName(WL) = "memview-pink" : APPText(WL) = "" : APPPass(WL) = TestDir & "/memview-pink"
        EndProcess(WRed)
        EndProcess(WPink)
        Pass(F)
        'AppView.Cnt がないとき
        ReDim APPName(0) : ReDim APPText(0) : ReDim APPConp(0) : ReDim APPPass(0) : ReDim APPVerS(0)
        EndProcess(WGreen)
        Pass(F)
        Assert.Equal(System.Drawing.Color.Red, Rows(F.ListView2, WRed.Id).Last().BackColor)
        Assert.Equal(System.Drawing.Color.HotPink, Rows(F.ListView2, WPink.Id).Last().BackColor)
        Assert.Equal(System.Drawing.Color.YellowGreen, Rows(F.ListView2, WGreen.Id).Last().BackColor)
    End Sub

    <Fact>
    Public Sub EndRowReachesEmptyListView1WithItsColourWhenCheckBox2IsOn()
        Dim F As Form1 = NewForm1()
        Dim P = StartProcess("memview-wlv1")
        Pass(F)
        F.List1.SetItemChecked(F.List1.Items.IndexOf(Microsoft.VisualBasic.Right("     " & P.Id, 5) & " memview-wlv1"), True)
        ' This test requires CheckBox2 to be on while ListView1 is empty, and expects the end row
        ' to reach ListView1 with the same red colour.
        F.CheckBox2.Checked = True
        EndProcess(P)
        Pass(F)
        Assert.Equal(1, F.ListView1.Items.Count)
        Assert.Equal("終了", F.ListView1.Items(0).SubItems(5).Text)
        Assert.Equal(System.Drawing.Color.Red, F.ListView1.Items(0).BackColor)
    End Sub
End Class
