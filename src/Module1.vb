' Samples every running process's memory on each call and records what changed as rows in the
' form's list views. GetProcesses enumerates process IDs and reads each process's module path and
' working set. It compares them with parallel arrays (WPID, WPG, WMEM, WSel, WFlg and WMSG passed
' in, plus the module-level WStart, WNetStat and WNetMem), which persist between calls and which
' WReDim grows together. WLVSet, WLV1Set and WLV2Set each fill one list-view row, taking
' descriptive text from WAPPSerch and window titles that PgList first gathers into List4 and then
' searches. State such as WDTime, DSEQ, MEMBuf, Pmc and WGoukei carries from call to call, and
' each routine reports its own errors in Form1.Label1 and returns instead of raising them.
Option Compare Text
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
''' <summary>
''' Option Compare Text makes string = and every InStr without an explicit compare argument ignore
''' case here. Name matches such as WPG(WLoc) = TPN and the List4 searches therefore treat "x.exe"
''' and "X.EXE" as equal.
''' </summary>
Module Module1
    'メモリーＶＩＥＷ 本体モジュール

    Public Const STILL_ACTIVE As Integer = &H103 'Get the exit code from
    'the GetExitCodeProcess call.
    Public Const NORMAL_PRIORITY_CLASS As Integer = &H20
    ''' <summary>
    ''' GetProcesses and PgList both open processes with this ORed with PROCESS_VM_READ before
    ''' asking for module names and memory counters.
    ''' </summary>
    Public Const PROCESS_QUERY_INFORMATION As Short = 1024 '&H400 'Get type of entry from the
    'GetModuleFileNameEx call.
    Public Const PROCESS_VM_READ As Short = &H10            'Read from the process.
    Public Const MAX_PATH As Short = 260 '&H104 'The character length for
    'an entry name.
    Public Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000 'The same as WinNT.h.
    Public Const SYNCHRONIZE As Integer = &H100000
    ''' <summary>
    ''' Combines the standard rights, SYNCHRONIZE and the low twelve specific-right bits into one
    ''' mask.
    ''' </summary>
    Public Const PROCESS_ALL_ACCESS As Integer = STANDARD_RIGHTS_REQUIRED Or SYNCHRONIZE Or &HFFF 'Get full access to a process.
    Public Const TH32CS_SNAPPROCESS As Integer = &H2

    'Windows Settings Error Const
    Public Const hNull As Short = 0 'Used to determine if the Windows
    'function returned a handle.
    Public Const WIN95_System_Found As Short = 1
    Public Const WINNT_System_Found As Short = 2

    'ログ関係DEFAULT
    Public Const Default_Log_Size As Integer = 10000000
    Public Const Default_Log_Days As Short = 0

    Public Const SPECIFIC_RIGHTS_ALL As Short = &HFFFFS
    Public Const STANDARD_RIGHTS_ALL As Integer = &H1F0000

    ''' <summary>
    ''' cb must carry the structure's byte size; GetProcesses sets Pmc.cb = Len(Pmc), which is 40
    ''' for its ten Integers, before each call.
    ''' </summary>
    Declare Function GetProcessMemoryInfo Lib "PSAPI.DLL" (ByVal hProcess As Integer, ByRef ppsmemCounters As PROCESS_MEMORY_COUNTERS, ByVal cb As Integer) As Integer

    ''' <summary>
    ''' Second of the previous GetProcesses pass, compared at one-second resolution to choose
    ''' between bumping DSEQ and starting a new second.
    ''' </summary>
    Public WDTime As Date '時間判定用
    ''' <summary>
    ''' 1 for the first pass in a second, then 2, 3 and so on for later passes in that same second.
    ''' Only its last two digits go into each row key, so DSEQ 3 gives "03" and 103 also gives "03".
    ''' </summary>
    Public DSEQ As Short   '同時刻の場合の連番
    ''' <summary>
    ''' Key of the latest "no change" row, built from the timestamp with DSEQ repeated in both
    ''' two-digit slots.
    ''' </summary>
    Public WFromTo As String '最新の時間
    ''' <summary>
    ''' Running memory total kept by WLVSet. It changes only for ITEM 2 rows, the ones written to
    ''' ListView2, so copying a row into ListView1 does not count it twice.
    ''' </summary>
    Public WGoukei As Double

    ''' <summary>
    ''' Refilled by GlobalMemoryStatus at the start of every GetProcesses pass and printed into the
    ''' seven system columns of each detailed row.
    ''' </summary>
    Public MEMBuf As MEMORYSTATUS    '使用メモリー

    ''' <summary>
    ''' Counters of the last process GetProcessMemoryInfo was called for; WLVSet prints them into
    ''' every detailed row. When a process's modules can't be read, its row shows the counters of
    ''' the process queried before it.
    ''' </summary>
    Public Pmc As PROCESS_MEMORY_COUNTERS


    ''' <summary>
    ''' Eight 32-bit fields in the order GlobalMemoryStatus writes them; reordering them would shift
    ''' every value shown in the system columns.
    ''' </summary>
    Public Structure MEMORYSTATUS
        Dim dwLength As Integer
        Dim dwMemoryLoad As Integer
        Dim dwTotalPhys As Integer
        Dim dwAvailPhys As Integer
        Dim dwTotalPageFile As Integer
        Dim dwAvailPageFile As Integer
        Dim dwTotalVirtual As Integer
        Dim dwAvailVirtual As Integer
    End Structure


    ''' <summary>
    ''' The five Integers plus the 128 inline characters (one byte each under the ANSI call) make up
    ''' the 148 bytes that getVersion stores in dwOSVersionInfoSize.
    ''' </summary>
    Structure OSVERSIONINFO
        Dim dwOSVersionInfoSize As Integer
        Dim dwMajorVersion As Integer
        Dim dwMinorVersion As Integer
        Dim dwBuildNumber As Integer
        Dim dwPlatformId As Integer
        <VBFixedString(128), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=128)> Dim szCSDVersion() As Char 'Maintenance string for PSS usage
    End Structure

    ''' <summary>
    ''' Ten 32-bit fields, so Len gives 40. WorkingSetSize is the figure GetProcesses compares with
    ''' the stored memory; the other counters appear in the detail columns.
    ''' </summary>
    Public Structure PROCESS_MEMORY_COUNTERS
        Dim cb As Integer
        Dim PageFaultCount As Integer
        Dim PeakWorkingSetSize As Integer
        Dim WorkingSetSize As Integer
        Dim QuotaPeakPagedPoolUsage As Integer
        Dim QuotaPagedPoolUsage As Integer
        Dim QuotaPeakNonPagedPoolUsage As Integer
        Dim QuotaNonPagedPoolUsage As Integer
        Dim PagefileUsage As Integer
        Dim PeakPagefileUsage As Integer
    End Structure
    'API Declarations
    Structure PROCESSENTRY32
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        Dim th32DefaultHeapID As Integer
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        ''' <summary>
        ''' MAX_PATH characters stored inline so the structure has a fixed size for marshalling.
        ''' </summary>
        <VBFixedString(MAX_PATH), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=MAX_PATH)> Dim szExeFile() As Char
    End Structure


    Declare Function Process32First Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Declare Function Process32Next Lib "kernel32" (ByVal hSnapshot As Integer, ByRef lppe As PROCESSENTRY32) As Integer
    Declare Function CloseHandle Lib "Kernel32.dll" (ByVal Handle As Integer) As Integer
    Declare Function OpenProcess Lib "Kernel32.dll" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcId As Integer) As Integer
    ''' <summary>
    ''' The first array element is passed ByRef so the API writes the IDs into the array starting
    ''' there; cb and cbNeeded count bytes, not entries.
    ''' </summary>
    Declare Function EnumProcesses Lib "PSAPI.DLL" (ByRef lpidProcess As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    ''' <summary>
    ''' ModuleName is a ByVal String that the call writes into. Callers fill it with at least nSize
    ''' spaces first and keep only the returned length.
    ''' </summary>
    Declare Function GetModuleFileNameExA Lib "PSAPI.DLL" (ByVal hProcess As Integer, ByVal hModule As Integer,
                                                           ByVal ModuleName As String, ByVal nSize As Integer) As Integer
    ''' <summary>
    ''' Same pattern as EnumProcesses: module handles land in the array from the element passed, and
    ''' cb is the buffer size in bytes.
    ''' </summary>
    Declare Function EnumProcessModules Lib "PSAPI.DLL" (ByVal hProcess As Integer, ByRef lphModule As Integer, ByVal cb As Integer, ByRef cbNeeded As Integer) As Integer
    Declare Function CreateToolhelp32Snapshot Lib "kernel32" (ByVal dwFlags As Integer, ByVal th32ProcessID As Integer) As Integer
    Declare Function GetVersionExA Lib "kernel32" (ByRef lpVersionInformation As OSVERSIONINFO) As Short
    Declare Function SetTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer, ByVal uElapse As Integer, ByVal lpTimerFunc As Integer) As Integer
    Declare Function KillTimer Lib "user32" (ByVal hWnd As Integer, ByVal nIDEvent As Integer) As Integer
    'メモリー数値 API
    Declare Sub GlobalMemoryStatus Lib "kernel32" (ByRef lpBuffer As MEMORYSTATUS)
    Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    Declare Function TerminateProcess Lib "kernel32" (ByVal hProcess As Integer, ByVal uExitCode As Integer) As Integer
    ''' <summary>
    ''' lpString must already hold cch characters; the return value is the title length, or 0 when
    ''' there is none.
    ''' </summary>
    Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hWnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Declare Function GetDesktopWindow Lib "user32" () As Integer
    Declare Function GetWindow Lib "user32" (ByVal hWnd As Integer, ByVal wCmd As Integer) As Integer
    Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hWnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    ''' <summary>
    ''' PgList walks top-level windows by taking the desktop's first child with GW_CHILD and then
    ''' each following sibling with GW_HWNDNEXT.
    ''' </summary>
    Public Const GW_CHILD As Short = 5
    Public Const GW_HWNDNEXT As Short = 2

    '処理状況データ設定用グローバル変数
    Public APPName() As String
    ''' <summary>
    ''' APPText, APPConp and APPVerS share indexes with APPName and APPPass. WAPPSerch picks an
    ''' index by path or by file name and returns the three text fields there.
    ''' </summary>
    Public APPText() As String
    Public APPConp() As String
    Public APPPass() As String
    Public APPVerS() As String

    ''' <summary>
    ''' Indexed like WPID and grown with it by WReDim. A non-empty value replaces the
    ''' increase/decrease text in a row: 開始 adds the old memory to WGoukei, and any other non-empty
    ''' value subtracts it. GetProcesses clears it after handling an entry.
    ''' </summary>
    Public WStart() As String
    ''' <summary>
    ''' Per-entry text shown in the network warning column of every detailed row.
    ''' </summary>
    Public WNetStat() As String
    ''' <summary>
    ''' Per-entry memory used for a stored PID whenever its module can't be read; a readable
    ''' module's working set replaces it for that pass.
    ''' </summary>
    Public WNetMem() As Integer

    'プロセスの一覧を取得し、メモリー使用量の変化をリストに表示する
    Public Function GetProcesses(ByRef WSel() As Boolean, ByRef WPID() As Integer, ByRef WPG() As String, _
                                  ByRef WMEM() As Integer, ByRef WFlg() As Boolean, ByRef WMSG() As Boolean, _
                                  ByVal WExeParm As String) As String

        ' One sampling pass. It returns "" on the normal path. Its real output is the rows added
        ' to ListView1 and ListView2, the List1 items, and the ByRef arrays, which it updates in
        ' place and may grow. All six ByRef arrays and the module arrays WStart, WNetStat and
        ' WNetMem must share one upper bound, since every lookup uses the same WLoc for all of
        ' them.
        Dim PGNAME As String
        Dim WC As Integer
        Dim WPMID(200), WLoc As Integer
        Dim TPN As String
        Dim NLen As Integer
        Dim BName As String
        Dim cbNeeded As Integer
        Dim ModulesFound As Integer
        Dim WMEMDATA As Integer
        ' Restarts at 0 each pass and rises once per enumerated ID and once per entry the closing
        ' loop reports, keeping row keys in enumeration order. Only its last two digits are used,
        ' so 7 gives "07" and 107 also gives "07".
        Dim SeqNo As Short  '順番を作る
        Dim WTime As String
        Dim WWinOPNF As String
        Dim WChange As String
        Dim WDATA As String
        Dim WRowKey As String
        Dim PG2 As String

        PGNAME = ""
        TPN = ""
        WChange = ""
        WTime = ""
        WWinOPNF = ""
        WMEMDATA = 0

        ' Any error jumps to L1, which shows the message in Label1 and returns; rows already added
        ' stay in place.
        On Error GoTo L1
        ' WWinOPNF = "1" routes selected entries through WLV1Set instead of writing ListView1
        ' directly, and it suppresses the "no change" row; PgList also returns early in this
        ' state.
        If Form1.CheckBox2.Checked = True Then
            WWinOPNF = "1"
        End If

        GetProcesses = ""
        ' Element 0 stays unused. EnumProcesses fills from element 1, so the ID loop can run from
        ' 1 to the count.
        Dim Processes(0) As Integer

        ' Timestamp with a trailing space. A row key is this plus two digits of DSEQ and two of
        ' SeqNo; for example, DSEQ 3 and SeqNo 7 give the suffix "0307".
        WDATA = VB.Format(Now, "yyyy/MM/dd HH:mm:ss ")

        ' A changed second resets DSEQ to 1 and rebuilds List4 from the current top-level windows,
        ' so the title lookups below see fresh windows.
        If VB.Format(WDTime, "yyyy/MM/dd HH:mm:ss ") = WDATA Then
            DSEQ = DSEQ + 1
        Else
            WDTime = Now
            DSEQ = 1
            PgList("作成", "", 0, "")
        End If

        '現在の使用メモリーを取得
        GlobalMemoryStatus(MEMBuf)

        'Windows95/98判定
        Select Case getVersion()
            ' Only platform ID 2 does work; for 1 or any other value the pass goes straight to the
            ' no-change check below.
            Case WIN95_System_Found
            Case WINNT_System_Found

                Dim pgsize As Integer
                Dim pgReturned As Integer
                ' Starts with an 8-byte buffer and a returned size of 96 so the loop runs at least
                ' once. Each round doubles the buffer, resizes Processes so elements 1 to pgsize/4
                ' hold exactly pgsize bytes, and asks again. A completely filled buffer may mean
                ' more IDs, so the loop stops only when fewer bytes come back than fit. With 120
                ' processes (480 bytes) it tries 16, 32 and so on up to 512, which returns 480 and
                ' ends the loop.
                pgsize = &H8
                pgReturned = &H60
                Do While pgsize <= pgReturned
                    ' Lets the form repaint and handle input during the scan, which also means
                    ' form events can run in the middle of a pass.
                    System.Windows.Forms.Application.DoEvents()
                    'At pgReturned, it will tell us how many bytes are currently returned
                    pgsize = pgsize * &H2
                    ReDim Processes(pgsize / 4)
                    EnumProcesses(Processes(1), pgsize, pgReturned)
                Loop


                Dim ii As Integer
                Dim dwHProcess As Integer
                Dim dwSize As Integer

                ' Bytes returned divided by 4 gives the ID count, for example 480 / 4 = 120 IDs.
                dwSize = pgReturned / 4

                For ii = 1 To dwSize
                    System.Windows.Forms.Application.DoEvents()
                    ' Returns 0 when the process can't be opened. The module lookup below is then
                    ' skipped, and the stored name and WNetMem value stand in.
                    dwHProcess = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, Processes(ii))
                    ' For a nonzero ID, the name first comes from the stored entry with the same
                    ' PID. A PID not yet stored is marked 判別不可能 and its slot is zeroed, so the
                    ' record step below skips it. As a result, the append branch further down runs
                    ' only for a stored PID whose current file name differs from its stored name.
                    If Processes(ii) = 0 Then
                    Else
                        TPN = ""
                        PGNAME = ""
                        ' WLoc doubles as the search result. After Exit For it holds the match;
                        ' after a full loop it is UBound(WPID) + 1, which the If that follows
                        ' tests.
                        For WLoc = 0 To UBound(WPID)
                            If WPID(WLoc) = Processes(ii) Then
                                TPN = WPG(WLoc)
                                PGNAME = WPG(WLoc)
                                WMEMDATA = WNetMem(WLoc)
                                If PGNAME = "" Then
                                    PGNAME = "???"
                                End If
                                Exit For
                            End If
                        Next WLoc
                        'ゼロ件のときは
                        If WLoc > UBound(WPID) Then
                            ' Zeroing the slot only affects the record and append steps; the
                            ' handle opened above is still used for the module lookup and is
                            ' closed afterwards.
                            Processes(ii) = 0
                            PGNAME = "判別不可能"
                            TPN = PGNAME
                        End If
                    End If

                    ' With no handle, the names and memory stay as taken from the stored arrays.
                    If dwHProcess = 0 Then
                    Else
                        ' WPMID receives module handles. 200 bytes is 50 Integers, inside the 201
                        ' slots, and only the first handle is used.
                        ModulesFound = EnumProcessModules(dwHProcess, WPMID(1), 200, cbNeeded)

                        If ModulesFound Then

                            'First retrieve the module's name
                            PG2 = Space(500)

                            ' NLen is the number of characters written, so Left drops the space
                            ' padding. The path is then upper-cased and trimmed, and BName also
                            ' has any Chr(0) removed before the file name is split off.
                            NLen = GetModuleFileNameExA(dwHProcess, WPMID(1), PG2, 500)
                            PGNAME = Left(PG2, NLen)
                            PGNAME = UCase(Trim(PGNAME))
                            BName = Trim(Replace_Renamed(PGNAME, Chr(0), ""))

                            'パスを除いたプログラム名を取得
                            TPN = GetElement(BName, "\", 0, 0, GetNumElements(Trim(Replace_Renamed(PGNAME, Chr(0), "")), "\") - 1)
                            ' cb must hold the structure size before the call; WorkingSetSize then
                            ' becomes the memory compared with the stored WMEM value.
                            Pmc.cb = Len(Pmc)
                            GetProcessMemoryInfo(dwHProcess, Pmc, Pmc.cb)
                            WMEMDATA = Pmc.WorkingSetSize
                            ' When no path came back, the display name becomes the raw
                            ' 500-character buffer between question marks.
                            If PGNAME = "" Then
                                PGNAME = "?" & PG2 & "?"
                            End If

                        End If

                    End If

                    ' Counted before the zero test, so a skipped ID still uses up a sequence
                    ' number.
                    SeqNo = SeqNo + 1
                    If Processes(ii) <> 0 Then
                        ' An entry matches only when both the PID and the file name TPN agree; a
                        ' stored PID now running a different file falls through to the append
                        ' branch.
                        For WLoc = 0 To UBound(WPID)
                            If WPID(WLoc) = Processes(ii) And WPG(WLoc) = TPN Then
                                ' Fills WTime with the titles of List4 windows owned by this PID,
                                ' each prefixed by a circled number.
                                PgList("チェック", "", WPID(WLoc), WTime)
                                WDATA = VB.Format(Now, "yyyy/MM/dd HH:mm:ss ")
                                WRowKey = WDATA & VB.Right("00" & DSEQ, 2) & VB.Right("00" & SeqNo, 2)
                                ' A row is written when memory changed or the entry has a status.
                                ' ListView2 receives every such row; ListView1 receives it only
                                ' when the entry is selected in WSel.
                                If WMEM(WLoc) <> WMEMDATA Or WStart(WLoc) <> "" Then
                                    WChange = "１"
                                    Form1.ListView2.Items.Add(WRowKey)
                                    WLVSet(Form1.ListView2, PGNAME, WPID(WLoc), WMEM(WLoc), WMEMDATA, WFlg(WLoc), WMSG(WLoc), 2, WTime, WLoc)
                                    If WSel(WLoc) = True Then
                                        If WWinOPNF = "" Then
                                            Form1.ListView1.Items.Add(WRowKey)
                                            WLVSet(Form1.ListView1, PGNAME, WPID(WLoc), WMEM(WLoc), WMEMDATA, WFlg(WLoc), WMSG(WLoc), 1, WTime, WLoc)
                                        Else
                                            WLV1Set(WRowKey, PGNAME, WPID(WLoc), WMEM(WLoc), WMEMDATA, WFlg(WLoc), WMSG(WLoc), 1, WTime, WLoc)
                                        End If
                                    End If
                                End If
                                ' Stored memory and status are updated whether or not a row was
                                ' written, so the next pass compares with this sample.
                                WMEM(WLoc) = WMEMDATA
                                WStart(WLoc) = ""
                                Exit For
                            End If
                        Next WLoc

                        If WLoc > UBound(WPID) Then
                            ' WReDim appends one slot at UBound + 1 holding TPN, the PID and the
                            ' current memory, unselected, with WFlg True and WMSG False.
                            WReDim(UBound(WPID) + 1, WPID, WPG, WMEM, WSel, WFlg, WMSG, _
                            TPN, Processes(ii), WMEMDATA)
                            ' Titles for the new entry, collected the same way as for a matched
                            ' one.
                            PgList("チェック", "", Processes(ii), WTime)
                            ' Copies the selection from the first entry with the same name. The
                            ' search includes the new slot itself, so when no earlier entry has
                            ' that name it matches itself and the selection stays False.
                            For WLoc = 0 To UBound(WPID)
                                If WPG(WLoc) = WPG(UBound(WPID)) Then
                                    WSel(UBound(WPID)) = WSel(WLoc)
                                    Exit For
                                End If
                            Next WLoc

                            WFlg(UBound(WPID)) = True
                            ' Check2 selects every new entry regardless of the copied state.
                            If Form1.Check2.Checked = True Then
                                WSel(UBound(WPID)) = True
                            End If

                            WChange = "１"
                            WDATA = VB.Format(Now, "yyyy/MM/dd HH:mm:ss ")
                            WRowKey = WDATA & VB.Right("00" & DSEQ, 2) & VB.Right("00" & SeqNo, 2)
                            Form1.ListView2.Items.Add(WRowKey)

                            ' Passing 0 as the new memory makes WLVSet treat the row as a
                            ' decrease. An entry stored with 5,000 shows 減 with a difference of
                            ' -5,000, and WGoukei drops by 5,000. The same 0 is what lets WLV1Set
                            ' write the row in the CheckBox2 mode.
                            WLVSet(Form1.ListView2, PGNAME, WPID(UBound(WPID)), WMEM(UBound(WPID)), 0, _
                                WFlg(UBound(WPID)), WMSG(UBound(WPID)), 2, WTime, UBound(WPID))

                            If WSel(UBound(WPID)) = True Then
                                If WWinOPNF = "" Then
                                    Form1.ListView1.Items.Add(WRowKey)
                                    WLVSet(Form1.ListView1, PGNAME, WPID(UBound(WPID)), WMEM(UBound(WPID)), 0, _
                                        WFlg(UBound(WPID)), WMSG(UBound(WPID)), 1, WTime, UBound(WPID))
                                Else
                                    WLV1Set(WRowKey, PGNAME, WPID(UBound(WPID)), WMEM(UBound(WPID)), 0, _
                                        WFlg(UBound(WPID)), WMSG(UBound(WPID)), 1, WTime, UBound(WPID))
                                End If
                            End If

                            ' A List1 line is the PID right-aligned in five characters, a space
                            ' and the name, for example "   42 X.EXE". The check-state sync below
                            ' compares against exactly this format.
                            Form1.List1.Items.Add(VB.Right("     " & WPID(UBound(WPID)), 5) & " " & WPG(UBound(WPID)))
                        End If
                    End If

                    ' Called for every ID, including when OpenProcess returned 0.
                    CloseHandle(dwHProcess)
                    If Form1.ListView1.Items.Count > 0 Then
                        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).EnsureVisible()
                    End If
                Next ii

                ' Only on the first pass of a new second: strips folders from stored names and
                ' sets each List1 checkbox from the WSel of the entry whose formatted line matches
                ' it. Lines with no matching entry are unchecked.
                If DSEQ = 1 Then
                    For WC = 0 To Form1.List1.Items.Count - 1
                        For WLoc = 0 To UBound(WPG)
                            'WPGがパスを含んでいる場合はパスを除去
                            If Folda(WPG(WLoc)) <> "" Then
                                Form1.Label1.Text = "GetProcesses wpgがパス付？PID=" & WPID(WLoc) & " PG=" & WPG(WLoc)
                                ' Keeps only the part after the last backslash. For "C:\A\B.EXE"
                                ' the folder "C:\A\" has length 5, so the right 10 - 5 = 5
                                ' characters, "B.EXE", remain. Label1 reports that a path was
                                ' found.
                                WPG(WLoc) = VB.Right(WPG(WLoc), WPG(WLoc).Length - Folda(WPG(WLoc)).Length)
                            End If

                            If VB6.GetItemString(Form1.List1, WC) = VB.Right("     " & WPID(WLoc), 5) & " " & WPG(WLoc) Then
                                Form1.List1.SetItemChecked(WC, WSel(WLoc))
                                Exit For
                            End If
                        Next WLoc
                        If WLoc > UBound(WPG) Then
                            Form1.List1.SetItemChecked(WC, False)
                        End If
                    Next WC
                End If

                ' Runs down to index 1, so entry 0 is never reported here. An entry with both WFlg
                ' and WMSG False gets one row with new memory 0 and then has WMSG set True, so it
                ' is reported only once.
                For WLoc = UBound(WPG) To 1 Step -1
                    If WFlg(WLoc) = False And WMSG(WLoc) = False Then
                        SeqNo = SeqNo + 1
                        If Form1.Check2.Checked = True Then
                            WSel(WLoc) = True
                        End If
                        WChange = "１"
                        WDATA = VB.Format(Now, "yyyy/MM/dd HH:mm:ss ")
                        WRowKey = WDATA & VB.Right("00" & DSEQ, 2) & VB.Right("00" & SeqNo, 2)
                        Form1.ListView2.Items.Add(WRowKey)

                        WLVSet(Form1.ListView2, WPG(WLoc), WPID(WLoc), WMEM(WLoc), 0, WFlg(WLoc), WMSG(WLoc), _
                         2, WTime, WLoc)
                        If WSel(WLoc) = True Then
                            If WWinOPNF = "" Then
                                Form1.ListView1.Items.Add(WRowKey)
                                WLVSet(Form1.ListView1, WPG(WLoc), WPID(WLoc), WMEM(WLoc), 0, WFlg(WLoc), WMSG(WLoc), _
                                       1, WTime, WLoc)
                            Else
                                WLV1Set(WRowKey, WPG(WLoc), WPID(WLoc), WMEM(WLoc), 0, _
                                         WFlg(WLoc), WMSG(WLoc), 1, WTime, WLoc)
                            End If
                        End If
                        WMSG(WLoc) = True
                        WStart(WLoc) = ""
                    End If
                Next WLoc
        End Select

        ' The placeholder row is written only when nothing changed in this pass, CheckBox2 is off
        ' and Check3 is checked.
        If WChange <> "１" And WWinOPNF = "" Then
            If Form1.Check3.CheckState = System.Windows.Forms.CheckState.Checked Then
                WDATA = VB.Format(Now, "yyyy/MM/dd HH:mm:ss ")
                WFromTo = WDATA & VB.Right("00" & DSEQ, 2) & VB.Right("00" & DSEQ, 2)
                Form1.ListView2.Items.Add(WFromTo)
                ' The name 変化なし makes WLVSet skip the lookup and colouring and pad the detail
                ' columns with blanks.
                WLVSet(Form1.ListView2, "変化なし", 0, 0, 0, False, True, 0, "", 0)
                ' The copy in ListView1 depends on entry 0's selection and shows WPG(0) as its
                ' name.
                If WSel(0) = True Then
                    Form1.ListView1.Items.Add(WFromTo)
                    WLVSet(Form1.ListView1, WPG(0), 0, 0, 0, False, True, 0, "", 0)
                End If
            End If
        End If

        If Form1.ListView1.Items.Count > 0 Then
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).EnsureVisible()
        End If

L0:
        Exit Function
' Shows the routine name, time, error number and description in Label1, then resumes at L0 to
' leave the function without raising.
L1:
        Form1.Label1.Text = "GetProcesses" & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Function
    '----------------------------------------------------------------------------------
    Public Sub WReDim(ByRef WCnt As Integer, ByRef WPID() As Integer, ByRef WPG() As String, _
    ByRef WMEM() As Integer, ByRef WSel() As Boolean, ByRef WFlg() As Boolean, _
    ByRef WMSG() As Boolean, ByRef WWPG As String, _
    ByRef WWPID As Integer, ByRef WWMEM As Integer)
        ' Grows the six ByRef arrays and the module arrays WNetStat, WStart and WNetMem to upper
        ' bound WCnt, keeping existing values. It then fills that slot with the given PID, name
        ' and memory, not selected, WFlg True, WMSG False, empty status and zero network memory.
        ' All nine are resized together so every index valid in WPID is valid in the others.
        On Error GoTo L1
        ReDim Preserve WPID(WCnt)
        ReDim Preserve WPG(WCnt)
        ReDim Preserve WMEM(WCnt)
        ReDim Preserve WSel(WCnt)
        ReDim Preserve WFlg(WCnt)
        ReDim Preserve WMSG(WCnt)
        ReDim Preserve WNetStat(WCnt)
        ReDim Preserve WStart(WCnt)
        ReDim Preserve WNetMem(WCnt)

        WPID(WCnt) = WWPID
        WPG(WCnt) = WWPG
        WMEM(WCnt) = WWMEM
        WSel(WCnt) = False
        WFlg(WCnt) = True
        WMSG(WCnt) = False
        WNetStat(WCnt) = ""
        WStart(WCnt) = ""
        WNetMem(WCnt) = 0
L0:     Exit Sub
L1:     Form1.Label1.Text = "WReDim " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Sub

    Public Sub WLVSet(ByRef WItmx As System.Windows.Forms.ListView, ByRef WPG As String, ByRef WPID As Integer, _
     ByRef WMEM1 As Integer, ByRef WMEM2 As Integer, ByRef WFlg As Boolean, ByRef WMSG As Boolean, _
     ByRef ITEM As Short, ByRef TXT As String, ByVal WIchi As Integer)
        ' Writes the columns of the item the caller has just added to WItmx, always the last one;
        ' without that item the Items(Count - 1) access fails and the handler reports it. After
        ' the key come the name, PID, old and new memory, a blank, the status or 増/減 text at index
        ' 5 and the difference at index 6. Then 21 more columns, 7 to 27, follow, so every row has
        ' the same width.
        Dim I As Integer

        Dim AppTX, AppCo, AppVS As String
        AppTX = "" : AppCo = "" : AppVS = ""
        On Error GoTo L1
        Dim WJanp As String
        WJanp = WPG
        ' Colours the row by the lookup result: HotPink for empty or 情報なし, Red for 検出情報なし,
        ' YellowGreen for AppView.Cnt情報なし, and the default otherwise. WAPPSerch may replace WJanp
        ' with the stored full path, which then becomes the name shown.
        If WJanp <> "変化なし" Then
            WAPPSerch(WJanp, AppTX, AppCo, AppVS)
            If AppTX = "" Or AppTX = "情報なし" Then
                WItmx.Items(WItmx.Items.Count - 1).BackColor = System.Drawing.Color.HotPink
            ElseIf AppTX = "検出情報なし" Then
                WItmx.Items(WItmx.Items.Count - 1).BackColor = System.Drawing.Color.Red
            ElseIf AppTX = "AppView.Cnt情報なし" Then
                WItmx.Items(WItmx.Items.Count - 1).BackColor = System.Drawing.Color.YellowGreen
            End If
        End If
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WJanp)    'プロセス名
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WPID)    'PID
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB6.Format(WMEM1, "#,###"))    'メモリー-1
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB6.Format(WMEM2, "#,###"))   'メモリー-2
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")   '変化分
        ' A status replaces the change columns. 開始 adds the old memory to WGoukei; any other
        ' status subtracts it and clears TXT, which, being ByRef, also clears the caller's title
        ' text.
        If WStart(WIchi) <> "" Then
            WItmx.Items(WItmx.Items.Count - 1).SubItems(5).Text = WStart(WIchi)
            If WStart(WIchi) = "開始" Then
                If ITEM = 2 Then
                    WGoukei = WGoukei + WMEM1
                End If
            Else
                TXT = ""

                If ITEM = 2 Then
                    WGoukei = WGoukei - WMEM1
                End If
            End If
        Else

            ' Example: old 10,000 and new 12,500 give 増 and a difference of 2,500, and a ListView2
            ' row adds 2,500 to WGoukei. Equal values leave index 5 blank.
            If WMEM2 - WMEM1 > 0 Then
                WItmx.Items(WItmx.Items.Count - 1).SubItems(5).Text = "増"
            ElseIf WMEM2 - WMEM1 < 0 Then
                WItmx.Items(WItmx.Items.Count - 1).SubItems(5).Text = "　減"
            End If
            WItmx.Items(WItmx.Items.Count - 1).SubItems(6).Text = VB6.Format((WMEM2 - WMEM1), "#,###")
            If ITEM = 2 Then
                WGoukei = WGoukei + WMEM2 - WMEM1
            End If
        End If

        ' Placeholder and nameless rows get 21 blank columns. Other rows get the total, seven
        ' MEMBuf values, eight Pmc counters, the network status, the titles and three lookup
        ' texts, which is also 21 (1 + 7 + 8 + 1 + 1 + 3).
        If WJanp = "変化なし" Or WJanp = "" Then
            For I = 7 To 27
                WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
            Next I
        Else
            '合計
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(WGoukei, "#,###"))
            'GlobalMemoryStatus
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwMemoryLoad, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwTotalPhys, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwAvailPhys, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwTotalPageFile, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwAvailPageFile, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwTotalVirtual, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(MEMBuf.dwAvailVirtual, "#,###"))
            'GetProcessMemoryInfo
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.PageFaultCount, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.PeakWorkingSetSize, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.QuotaPeakPagedPoolUsage, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.QuotaPagedPoolUsage, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.QuotaPeakNonPagedPoolUsage, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.QuotaNonPagedPoolUsage, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.PagefileUsage, "#,###"))
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(VB.Format(Pmc.PeakPagefileUsage, "#,###"))

            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WNetStat(WIchi))  'ネット状況警告

            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(TXT)
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(AppTX)
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(AppCo)
            WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(AppVS)
        End If

L0:     Exit Sub
L1:     Form1.Label1.Text = "WLVSet " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description


        Resume L0
    End Sub
    Public Sub WLV1Set(ByRef WTime As String, ByRef WPG As String, ByRef WPID As Integer, _
ByRef WMEM1 As Integer, ByRef WMEM2 As Integer, ByRef WFlg As Boolean, ByRef WMSG As Boolean, _
ByRef ITEM As Short, ByRef TXT As String, ByVal WIchi As Integer)

        ' ListView1 writer for the CheckBox2 mode. It returns at once unless WMEM2 is 0, so of the
        ' rows GetProcesses sends here, only new-entry and closing-loop rows get through. Unlike
        ' WLVSet, it adds the item itself, keyed by WTime (GetProcesses passes the row key). It
        ' leaves the memory, change and counter columns blank while keeping the same 28-column
        ' layout, and it does not touch WGoukei.
        Dim I As Integer
        Dim AppTX, AppCo, AppVS As String
        AppTX = "" : AppCo = "" : AppVS = ""
        On Error GoTo L1
        Dim WJanp As String
        If WMEM2 <> 0 Then
            Exit Sub
        End If
        WJanp = WPG
        Form1.ListView1.Items.Add(WTime)
        If WJanp <> "変化なし" Then
            WAPPSerch(WJanp, AppTX, AppCo, AppVS)
            If AppTX = "" Or AppTX = "情報なし" Then
                Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).BackColor = System.Drawing.Color.HotPink
            ElseIf AppTX = "検出情報なし" Then
                Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).BackColor = System.Drawing.Color.Red
            ElseIf AppTX = "AppView.Cnt情報なし" Then
                Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).BackColor = System.Drawing.Color.YellowGreen
            End If
        End If
        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(WJanp)    'プロセス名
        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(WPID)    'PID
        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")    'mem-1
        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")    'mem-2
        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
        Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
        ' The status goes in index 5. 終了 also clears TXT, and through ByRef the caller's variable.
        If WStart(WIchi) <> "" Then
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems(5).Text = WStart(WIchi)
            If WStart(WIchi) = "終了" Then
                TXT = ""
            End If
        End If
        If WJanp = "変化なし" Or WJanp = "" Then
            For I = 7 To 27
                Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Next I
        Else
            ' Sixteen blanks stand where WLVSet puts the total, memory and counter values, which
            ' keeps the network, title and lookup columns at indexes 23 to 27.
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add("")
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(WNetStat(WIchi))  'ネットワーク状況の警告
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(TXT)
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(AppTX)
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(AppCo)
            Form1.ListView1.Items(Form1.ListView1.Items.Count - 1).SubItems.Add(AppVS)
        End If
L0:     Exit Sub
L1:     Form1.Label1.Text = "WLV1Set " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Sub
    Public Sub WLV2Set(ByRef WItmx As System.Windows.Forms.ListView, ByRef WPG As String, ByRef WPID As Integer, _
 ByRef WMEM1 As Integer, ByRef WMEM2 As Integer, ByRef WFlg As Boolean, ByRef WMSG As Boolean, ByRef ITEM As Short, ByRef TXT As String, ByVal WIchi As Integer)
        Dim Desc As String
        Dim LegalC As String
        Dim FileVer As String
        Desc = ""
        LegalC = "" : FileVer = ""
        Dim IOF As System.IO.FileInfo
        On Error GoTo L1

        ' An empty path raises an error here, which goes to the handler before any column is
        ' added.
        IOF = My.Computer.FileSystem.GetFileInfo(TXT)

        If IOF.Exists Then
            Dim appInfo As System.Diagnostics.FileVersionInfo
            appInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(TXT)
            FileVer = appInfo.FileVersion
            Desc = appInfo.FileDescription

            LegalC = appInfo.LegalCopyright
        End If

        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WPG)    'プロセス名
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WPID)    'PID
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")    'mem-1
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")    'mem-2
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WStart(WIchi))

        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add("")

        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(WNetStat(WIchi))  'ネットワーク状況の警告
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(TXT)
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(Desc)
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(LegalC)
        WItmx.Items(WItmx.Items.Count - 1).SubItems.Add(FileVer)

        WItmx.Items(WItmx.Items.Count - 1).BackColor = System.Drawing.Color.Red

L0:     Exit Sub
L1:     Form1.Label1.Text = "WLV2Set " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Sub

    Private Function getVersion() As Integer
        ' Returns the platform ID that GetVersionExA fills in. The size field must be set first:
        ' 148 is the five 4-byte Integers plus the 128-byte ANSI string. On an error the result
        ' stays 0, which matches neither platform case in GetProcesses.
        Dim VInfo As OSVERSIONINFO
        On Error GoTo L1

        VInfo.dwOSVersionInfoSize = 148
        VInfo.szCSDVersion = Space(128)
        GetVersionExA(VInfo)
        getVersion = VInfo.dwPlatformId

L0:     Exit Function
L1:     Form1.Label1.Text = "getVersion " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Function

    '----------------------------------------------------------------------------------
    'リストより文字列を取り出す
    Public Function GetElement(ByVal strList As String, ByVal strDelimiter As String, _
                               ByVal lngNumColumns As Integer, ByVal lngRow As Integer, _
                               ByVal lngColumn As Integer) As String
        ' Returns the zero-based lngColumn-th field of strList split on strDelimiter, compared as
        ' text. When lngRow is nonzero the index becomes lngRow * lngNumColumns + lngColumn,
        ' treating the list as rows of lngNumColumns fields. Appending one delimiter lets the last
        ' field be cut like the others. Example: "C:\APP\X.EXE" with column 2 drops "C:" and
        ' "APP", leaving "X.EXE\", and returns "X.EXE". An index past the last field returns ""
        ' once the remaining text is empty.
        Dim i As Integer

        On Error GoTo L1

        strList = strList & strDelimiter

        'Find and return the specified element in the string list

        lngColumn = VB.IIf(lngRow = 0, lngColumn, lngRow * lngNumColumns + lngColumn)

        For i = 0 To lngColumn - 1
            strList = VB.Mid(strList, InStr(strList, strDelimiter, VB.CompareMethod.Text) + Len(strDelimiter), Len(strList))
            If Len(strList) = 0 Then
                GetElement = ""
                Exit Function
            End If

        Next i

        GetElement = VB.Left(strList, (InStr(strList, strDelimiter, VB.CompareMethod.Text)) - 1)

L0:     Exit Function
L1:     Form1.Label1.Text = "GetElement " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Function

    '----------------------------------------------------------------------------------
    'リストの文字列から項目の数を返す
    Public Function GetNumElements(ByVal strList As String, ByVal strDelimiter As String) As Short
        ' Counts fields by appending one delimiter, then cutting up to and one character past each
        ' delimiter until none is left; "C:\APP\X.EXE" gives 3. Empty input gives 0. The
        ' one-character step matches the single backslash GetProcesses passes.
        Dim lngCount As Short

        On Error GoTo L1


        If Len(strList) = 0 Then
            GetNumElements = 0
            Exit Function
        End If

        strList = strList & strDelimiter
        Do While InStr(strList, strDelimiter, VB.CompareMethod.Text)
            lngCount = lngCount + 1
            strList = VB.Mid(strList, InStr(strList, strDelimiter, VB.CompareMethod.Text) + 1, Len(strList))
        Loop

        GetNumElements = lngCount

L0:     Exit Function
L1:     Form1.Label1.Text = "GetNumElements " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Function

    '文字列置き換え
    Public Function Replace_Renamed(ByRef sInput As String, ByRef WhatToReplace As String, ByRef ReplaceWith As String) As String

        ' Replaces every text-compared, case-insensitive occurrence of WhatToReplace with
        ' ReplaceWith. Each search resumes just after the inserted replacement, so inserted text
        ' is never searched again; starting lL at 1 - Len(ReplaceWith) makes the first search
        ' begin at position 1. Example: removing Chr(0) from "AB" followed by two Chr(0) finds
        ' position 3, leaves "AB" plus one Chr(0), finds position 3 again, and then returns "AB".
        Dim sTemp As String

        Dim lL As Integer

        On Error GoTo L1


        sTemp = sInput

        ' Set position back at the beginning of the string data
        lL = (-Len(ReplaceWith)) + 1

        Do

            ' Find wanted string
            lL = InStr(lL + Len(ReplaceWith), sTemp, WhatToReplace, vbTextCompare)

            ' IF NOT FOUND EXIT OUT

            If lL = 0 Then
                Replace_Renamed = sTemp
                Exit Do
            End If

            ' Remove the FIND string
            sTemp = Left(sTemp, lL - 1) & ReplaceWith & Right(sTemp, Len(sTemp) - lL - Len(WhatToReplace) + 1)

        Loop


L0:     Exit Function
L1:     Form1.Label1.Text = "Replace_Renamed " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Function

    '***ストリング内の関係する項目を取り出す***
    Public Function InfoSep(ByRef WSIF As String, ByRef WShori As String, ByRef WStopChr As String) As String
        ' Returns the text after the marker WShori up to the next WStopChr, or up to the end when
        ' the stop text is empty or absent. For WShori "NetView" or "", the text is taken from the
        ' start. Returns "" when the marker is missing or the slice is empty. Example: " BName=X
        ' PID=5 TXT=Title PASS=C:\X" with " TXT=" and " PASS=" gives "Title".
        Dim WSP As Integer
        Dim WSP1 As Integer

        On Error GoTo L1

        InfoSep = ""
        If WShori = "NetView" Or WShori = "" Then
            WSP = 1
            If WStopChr <> "" Then
                WSP1 = InStr(1, WSIF, WStopChr)
                If WSP1 = 0 Then
                    WSP1 = Len(WSIF) + 1
                End If
            Else
                WSP1 = Len(WSIF) + 1
            End If
        Else
            WSP = InStr(1, WSIF, WShori)
            If WSP > 0 Then
                If WStopChr <> "" Then
                    WSP1 = InStr(WSP + Len(WShori), WSIF, WStopChr)
                    If WSP1 = 0 Then
                        WSP1 = Len(WSIF) + 1
                    End If
                Else
                    WSP1 = Len(WSIF) + 1
                End If
                WSP = WSP + Len(WShori)
            End If
        End If

        If WSP > 0 And WSP1 > 0 And WSP < WSP1 Then InfoSep = Mid(WSIF, WSP, WSP1 - WSP)

L0:     Exit Function
L1:     Form1.Label1.Text = "InfoSep " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Function

    '<<<文字分析クリア関数>>>
    '***ストリング内の関係する項目をブランクにする***
    Public Function InfoClear(ByRef WInfo As String, ByRef WData As String) As String
        ' Overwrites the first occurrence of WData inside WInfo with the same number of spaces,
        ' changing the caller's string through ByRef; the return value is "" either way.
        Dim WSP As Short
        Dim WSPL As Short
        On Error GoTo L1

        WSP = InStr(1, WInfo, WData)
        WSPL = Len(WData)
        If WSP > 0 And WSPL > 0 Then
            Mid(WInfo, WSP, WSPL) = Space(WSPL)
            InfoClear = ""
        Else
            InfoClear = ""
        End If
L0:     Exit Function
L1:     Form1.Label1.Text = "InfoClear " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Function
    '============================================================================================
    'ファイル名から「フォルダー」部を抽出する
    Public Function Folda(ByRef WFILE As String) As String
        ' Returns the folder part of WFILE including the final backslash, or "" when there is
        ' none. The loop moves its start one position per step while a backslash still lies at or
        ' after it, so WSP1 ends at the last backslash. Example: "C:\A\B.EXE" ends with WSP1 = 5
        ' and gives "C:\A\". Callers subtract its length to get "B.EXE".
        Dim WSP As Integer
        Dim WSP1 As Integer

        On Error GoTo L1
        Folda = ""
        WSP = 1
        WSP1 = 0
        If WFILE.Length <> 0 Then
            While InStr(WSP, WFILE, "\") > 0
                WSP1 = WSP
                WSP = WSP + 1
            End While
            If WSP1 = 0 Then
            Else
                Folda = Mid(WFILE, 1, WSP1)
            End If
        End If
L0:     Exit Function
L1:     Form1.Label1.Text = "Folda " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Function


    '対象のプロセス情報をＣＡＰＴＩＯＮの中から探し取得する
    Public Sub PgList(ByRef Shori As String, ByRef BName As String, ByRef PID As Integer, ByRef TXT As String)
        Dim AddTask_HD() As Integer
        Dim AddPID() As Integer
        Dim WC As Short
        Dim WD As Integer
        Dim Task_HD As Integer          'トップウィンドウハンドル
        Dim NextTask_HD As Integer      'ネクストタスクハンドル
        Dim WFound As String
        Dim WPIDFound As String
        Dim WE, WJ, WK, WM As Integer
        Dim WnextT_HD As Integer
        Dim WB_no As Short
        Dim WTasknextOK As Integer
        Dim WMojicho As String
        Dim WTaskName As New VB6.FixedLengthString(1000)
        Dim WFileName As New VB6.FixedLengthString(1000)
        Dim WBName As String
        Dim WChk() As String
        Dim WPMID(1000) As Integer

        On Error GoTo L1

        If Form1.CheckBox2.Checked = True Then
            If Shori = "チェック" Then
                TXT = ""
            End If
            Exit Sub
        End If

        If Shori = "チェック" Then '処理区分　チェックのとき
            WMojicho = "①②③④⑤⑥⑦⑧⑨⑩⑪⑫⑬⑭⑮⑯⑰⑱⑲⑳"
            TXT = ""
            ' With neither a name nor a PID given, it returns an empty TXT rather than every
            ' title.
            If BName = "" And PID = 0 Then
                Exit Sub
            End If

            WE = 0
            For WC = 0 To Form1.List4.Items.Count - 1
                WFound = ""
                If BName <> "" Then
                    ' The text compare means "BNAME=" also matches the "BName=" stored in
                    ' List4.
                    If InStr(1, VB6.GetItemString(Form1.List4, WC), "BNAME=" & BName, vbTextCompare) > 0 Then
                        WFound = "1"
                    End If
                Else
                    WFound = "1"
                End If
                WPIDFound = ""
                If WFound = "1" Then
                    If PID <> 0 Then
                        ' The spaces around the number keep PID 5 from matching " PID=15 " or "
                        ' PID=51 ".
                        If InStr(1, VB6.GetItemString(Form1.List4, WC), " PID=" & PID & " ", vbTextCompare) > 0 Then

                            WPIDFound = "1"
                        End If
                    Else
                        WPIDFound = "1"
                    End If
                End If
                If WFound = "1" And WPIDFound = "1" Then
                    ' Labels run from ① to ⑳ and then restart, so a 21st match is labelled ①
                    ' again; matches are joined with no separator.
                    WE = WE + 1
                    If WE > 20 Then WE = 1

                    TXT = TXT & Mid(WMojicho, WE, 1) & "=" & InfoSep(VB6.GetItemString(Form1.List4, WC), " TXT=", " PASS=")
                End If
            Next WC
            ' ChgChr turns control characters into "!" and double quotes into single quotes in the
            ' collected titles.
            TXT = ChgChr(TXT, """", "'")

        Else
            ' Rebuild mode: List4 is cleared and refilled from the current list of top-level
            ' windows.
            Form1.List4.Items.Clear()
            'デスクトップのウィンドウハンドル取得
            Task_HD = GetDesktopWindow()
            '最初の子ウィンドウハンドル取得
            NextTask_HD = GetWindow(Task_HD, GW_CHILD)
            WnextT_HD = NextTask_HD
            WB_no = 0
            '----------------------------------------------------------------
            Do While NextTask_HD
                WTaskName.Value = ""
                WFileName.Value = ""
                ' AddTask_HD and AddPID grow by one slot per window visited, indexed by WB_no.
                ReDim Preserve AddTask_HD(WB_no)
                ReDim Preserve AddPID(WB_no)
                AddTask_HD(WB_no) = NextTask_HD

                If WnextT_HD <> 0 Then
                    Dim APP_HD As Integer
                    ' Stores the owning process ID in AddPID(WB_no); a 0 result skips the window.
                    WTasknextOK = GetWindowThreadProcessId(NextTask_HD, AddPID(WB_no))
                    If WTasknextOK <> 0 Then

                        Dim WWinTitle, PGNAME2 As String
                        WWinTitle = ""
                        'ウィンドウ名を取得する
                        WK = GetWindowText(AddTask_HD(WB_no), WTaskName.Value, 1000)

                        ' The title is passed through List3 and read back, and the read-back text
                        ' is what gets stored.
                        If WK <> 0 Then
                            Form1.List3.Items.Clear()
                            WWinTitle = Trim(Microsoft.VisualBasic.Left(WTaskName.Value, WK))
                            Form1.List3.Items.Add(WWinTitle)

                            WWinTitle = Trim(VB6.GetItemString(Form1.List3, 0))
                        End If
                        WBName = ""
                        PGNAME2 = ""
                        APP_HD = OpenProcess(PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ, 0, AddPID(WB_no))
                        If APP_HD <> 0 Then
                            ' Only the first module handle, WPMID(1), is used for the path; 1000
                            ' bytes is room for 250 handles in the 1001-slot array.
                            WD = EnumProcessModules(APP_HD, WPMID(1), 1000, WM)
                            WFileName.Value = Space$(1000)
                            WD = GetModuleFileNameExA(APP_HD, WPMID(1), WFileName.Value, 1000)

                            If WD > 0 Then
                                Form1.List3.Items.Clear()
                                PGNAME2 = Trim(Microsoft.VisualBasic.Left(WFileName.Value, WD))
                                Form1.List3.Items.Add(PGNAME2)
                                PGNAME2 = VB6.GetItemString(Form1.List3, 0)

                                'パスを除いたファイル名
                                WBName = VB.Right(PGNAME2, Len(PGNAME2) - Len(Folda(PGNAME2)))

                            End If
                        End If

                        'ハンドルを閉じる
                        CloseHandle(APP_HD)

                        ' Windows without a module path, and certain windows recognised by the
                        ' titles tested here, are left out of List4.
                        If WBName <> "" And PGNAME2 <> "" And WWinTitle <> "Program Manager" Then
                            If VB.Left(WWinTitle, 5) = "msime" Then
                            Else
                                ' Three forms for the duplicate test: the full line, the same line
                                ' with an empty title, and the prefix up to the PID.
                                WChk = {" BName=" & WBName & " PID=" & AddPID(WB_no) & " TXT=" & WWinTitle & " PASS=" & PGNAME2, _
                                        " BName=" & WBName & " PID=" & AddPID(WB_no) & " TXT= PASS=" & PGNAME2, _
                                     " BName=" & WBName & " PID=" & AddPID(WB_no)}
                                If InStr(1, WWinTitle, "Default IME", vbTextCompare) = 0 And InStr(1, WWinTitle, "imejpstmain81", vbTextCompare) = 0 Then
                                    ' An identical line stops the add. A line for the same process
                                    ' with an empty title is removed so the titled line replaces
                                    ' it; setting WJ to Count makes the test below add. A window
                                    ' with no title is not added when any line for its process
                                    ' already exists.
                                    For WJ = 0 To Form1.List4.Items.Count - 1
                                        If VB6.GetItemString(Form1.List4, WJ) = WChk(0) Then Exit For
                                        If VB6.GetItemString(Form1.List4, WJ) = WChk(1) Then
                                            Form1.List4.Items.RemoveAt(WJ)
                                            WJ = Form1.List4.Items.Count
                                            Exit For
                                        End If
                                        If WWinTitle = "" And Microsoft.VisualBasic.Left(VB6.GetItemString(Form1.List4, WJ), Len(WChk(2))) = WChk(2) Then
                                            Exit For
                                        End If
                                    Next WJ
                                    If WJ > Form1.List4.Items.Count - 1 Then
                                        Form1.List4.Items.Add(WChk(0))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                WB_no = WB_no + 1
                NextTask_HD = GetWindow(NextTask_HD, GW_HWNDNEXT)
                ' When the next window has no child, WnextT_HD takes the window itself. It is zero
                ' only once the walk has ended, so the check at the top of the loop passes for
                ' every window visited.
                WnextT_HD = GetWindow(NextTask_HD, GW_CHILD)
                If WnextT_HD = 0 Then
                    WnextT_HD = NextTask_HD
                End If
            Loop
            '----------------------------------------------------------------
        End If

L0:     Exit Sub
L1:     Form1.Label1.Text = "PgList " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description
        Resume L0
    End Sub

    Public Sub WAPPSerch(ByRef WPG As String, ByRef WAPPText As String, ByRef WAPPConp As String, ByRef WAPPVerS As String)

        ' Defaults to AppView.Cnt情報なし when WPG is empty or APPName has at most one element, and to
        ' 検出情報なし when no entry matches. A match is a full path equal to APPPass or a file name
        ' equal to APPName; a match replaces the caller's WPG with the stored APPPass. For both
        ' not-found outcomes, a WPG containing a folder is read for its file version resource
        ' instead, which overwrites all three outputs. If APPName is unset, the GetLength call
        ' raises an error and the defaults stay.
        On Error GoTo L1

        WAPPText = "AppView.Cnt情報なし" : WAPPConp = "" : WAPPVerS = ""
        Dim WL As Double
        Dim WPGNAME As String
        If WPG <> "" And APPName.GetLength(0) > 1 Then
            WPGNAME = VB.Right(WPG, Len(WPG) - Len(Folda(WPG)))
            For WL = 0 To UBound(APPName)
                If WPG = APPPass(WL) Then Exit For
                If WPGNAME = APPName(WL) Then Exit For
            Next WL
            If WL <= UBound(APPName) Then
                WPG = APPPass(WL)
                WAPPText = APPText(WL) : WAPPConp = APPConp(WL) : WAPPVerS = APPVerS(WL)
            Else        '検出できない場合
                WAPPText = "検出情報なし"
            End If
        End If
        If (WAPPText = "AppView.Cnt情報なし" Or WAPPText = "検出情報なし") And Folda(WPG).Length > 0 Then
            Dim appInfo As System.Diagnostics.FileVersionInfo
            ' A missing file raises an error here, and the handler returns with whichever outputs
            ' were already set.
            appInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(WPG)
            WAPPVerS = appInfo.FileVersion
            WAPPText = appInfo.FileDescription
            WAPPConp = appInfo.LegalCopyright
        End If
L0:     Exit Sub
L1:     Form1.Label1.Text = "WAPPSerch " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Sub

    Public Function ChgChr(ByRef WData As String, ByRef ChgBefor As String, ByRef ChgAfter As String) As String
        ' First turns every character whose Asc code is below that of a space into "!". It then
        ' maps each character found in ChgBefor to the character at the same position in ChgAfter.
        ' Example: ChgChr(text, """", "'"), as PgList calls it, turns A"B into A'B.
        Dim ii, ii2 As Double
        Dim Cmoji As String
        On Error GoTo L1
        Cmoji = WData
        For ii = 1 To Len(Cmoji)
            If Asc(Mid(Cmoji, ii, 1)) < Asc(" ") Then
                Mid(Cmoji, ii, 1) = "!"
            End If
        Next ii

        For ii = 1 To Len(Cmoji)
            For ii2 = 1 To Len(ChgBefor)
                If Mid(Cmoji, ii, 1) = Mid(ChgBefor, ii2, 1) Then
                    Mid(Cmoji, ii, 1) = Mid(ChgAfter, ii2, 1)
                    Exit For
                End If
            Next ii2
        Next ii
        ChgChr = Cmoji
L0:     Exit Function
L1:     'An error occured in this function. Report it.
        Form1.Label1.Text = "ChgChr " & VB.Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & Str(Err.Number) & " 内容=" & Err.Description

        Resume L0
    End Function

End Module
