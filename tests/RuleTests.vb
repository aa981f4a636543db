'Module1 の仕事が頼る決まり（Windows API を使わないもの）
Public Class RuleTests

    <Fact>
    Public Sub WLVSetMarksChangeAndTotalsOnlyListView2Rows()
        ' The running total starts at 0 because NewForm1 resets WGoukei.
        Dim F As Form1 = NewForm1()
        F.ListView2.Items.Add("k1")
        WLVSet(F.ListView2, "A", 1, 1000, 1500, True, False, 2, "", 0)
        F.ListView2.Items.Add("k2")
        WLVSet(F.ListView2, "A", 1, 1500, 1200, True, False, 2, "", 0)
        F.ListView1.Items.Add("k3")
        WLVSet(F.ListView1, "A", 1, 1200, 2000, True, False, 1, "", 0)
        F.ListView2.Items.Add("k4")
        WLVSet(F.ListView2, "A", 1, 2000, 2000, True, False, 2, "", 0)
        Dim R1 = F.ListView2.Items(0), R2 = F.ListView2.Items(1), R3 = F.ListView1.Items(0), R4 = F.ListView2.Items(2)
        Assert.Equal({"増", "500", "500"}, {R1.SubItems(5).Text, R1.SubItems(6).Text, R1.SubItems(7).Text})
        Assert.Equal({"　減", "-300", "200"}, {R2.SubItems(5).Text, R2.SubItems(6).Text, R2.SubItems(7).Text})
        Assert.Equal({"増", "800", "200"}, {R3.SubItems(5).Text, R3.SubItems(6).Text, R3.SubItems(7).Text})
        Assert.Equal({"", "", "200"}, {R4.SubItems(5).Text, R4.SubItems(6).Text, R4.SubItems(7).Text})
        Assert.Equal(28, R1.SubItems.Count)
    End Sub

    <Fact>
    Public Sub WLVSetStartAddsAndEndTakesAwayTheFirstFigureOnListView2()
        Dim F As Form1 = NewForm1()
        Dim TXT As String = "タイトル"
        ' WStart(0) decides the row kind. On 開始 the total becomes 700 in ListView2, and ListView1
        ' only repeats it. On 終了 the old 300 is subtracted to give 400, and the title column is
        ' left blank.
        WStart(0) = "開始"
        F.ListView2.Items.Add("k1")
        WLVSet(F.ListView2, "A", 1, 700, 900, True, False, 2, TXT, 0)
        F.ListView1.Items.Add("k2")
        WLVSet(F.ListView1, "A", 1, 700, 900, True, False, 1, TXT, 0)
        WStart(0) = "終了"
        F.ListView2.Items.Add("k3")
        WLVSet(F.ListView2, "A", 1, 300, 0, False, False, 2, TXT, 0)
        Assert.Equal({"開始", "700", "タイトル"}, {F.ListView2.Items(0).SubItems(5).Text, F.ListView2.Items(0).SubItems(7).Text, F.ListView2.Items(0).SubItems(24).Text})
        Assert.Equal("700", F.ListView1.Items(0).SubItems(7).Text)
        Assert.Equal({"終了", "400", ""}, {F.ListView2.Items(1).SubItems(5).Text, F.ListView2.Items(1).SubItems(7).Text, F.ListView2.Items(1).SubItems(24).Text})
    End Sub

    <Fact>
    Public Sub BackslashPathSplitsIntoNameAndFolder()
        Dim WPath As String = "\TMP\MEMVIEW-TEST\SLEEP"
        Dim WName As String = "SLEEP"
        ' A leading backslash yields an empty first field, so the fields are "", TMP, MEMVIEW-TEST
        ' and SLEEP. Index 3 is the name, and index 4 is past the end and gives "".
        Assert.Equal(4, GetNumElements(WPath, "\"))
        Assert.Equal(0, GetNumElements("", "\"))
        Assert.Equal("SLEEP", GetElement(WPath, "\", 0, 0, GetNumElements(WPath, "\") - 1))
        Assert.Equal("TMP", GetElement(WPath, "\", 0, 0, 1))
        Assert.Equal("", GetElement(WPath, "\", 0, 0, 4))
        ' Folda keeps everything up to and including the last backslash, and gives "" when there
        ' is none.
        Assert.Equal("\TMP\MEMVIEW-TEST\", Folda(WPath))
        Assert.Equal("", Folda(WName))
    End Sub

    <Fact>
    Public Sub InfoSepCutsBetweenMarkAndStop()
        ' The mark matches regardless of case. Without the stop, the cut runs to the end. Without
        ' the mark, the result is "". An empty mark cuts from the start.
        Assert.Equal("abc", InfoSep(" BName=x PID=1 TXT=abc PASS=\x", " TXT=", " PASS="))
        Assert.Equal("abc", InfoSep(" BName=x PID=1 txt=abc", " TXT=", " PASS="))
        Assert.Equal("", InfoSep(" BName=x PID=1", " TXT=", " PASS="))
        Assert.Equal("abc", InfoSep("abc,def", "", ","))
    End Sub

    <Fact>
    Public Sub PgListCheckCollectsTitlesOfMatchingList4Lines()
        Dim F As Form1 = NewForm1()
        Dim TXT As String = "前の値"
        F.List4.Items.Add(" BName=a.exe PID=15 TXT=One ""q"" PASS=\a.exe")
        F.List4.Items.Add(" BName=b.exe PID=150 TXT=Two PASS=\b.exe")
        F.List4.Items.Add(" BName=a.exe PID=15 TXT=Three PASS=\a.exe")
        ' PID 15 matches exactly, not the 150 line. The titles are numbered ①, ②, and double
        ' quotes become single quotes.
        PgList("チェック", "", 15, TXT)
        Assert.Equal("①=One 'q'②=Three", TXT)
        PgList("チェック", "B.EXE", 0, TXT)
        Assert.Equal("①=Two", TXT)
        ' With neither a name nor a PID nothing matches, so TXT is cleared to "".
        PgList("チェック", "", 0, TXT)
        Assert.Equal("", TXT)
        F.CheckBox2.Checked = True
        TXT = "前の値"
        ' With CheckBox2 on, TXT is cleared even though a line matches.
        PgList("チェック", "", 15, TXT)
        Assert.Equal("", TXT)
    End Sub

    <Fact>
    Public Sub ChgChrMapsByPositionAndMarksControlCharacters()
        Assert.Equal("a'b", ChgChr("a""b", """", "'"))
        ' Each character of the second argument maps to the character at the same position in the
        ' third. A control character such as Chr(1) becomes "!".
        Assert.Equal("yxc", ChgChr("abc", "ab", "yx"))
        Assert.Equal("a!b", ChgChr("a" & Chr(1) & "b", """", "'"))
    End Sub
End Class
