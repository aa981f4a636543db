<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Check2 = New System.Windows.Forms.CheckBox()
        Me.Check3 = New System.Windows.Forms.CheckBox()
        Me.CheckBox2 = New System.Windows.Forms.CheckBox()
        Me.List1 = New System.Windows.Forms.CheckedListBox()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.ListView2 = New System.Windows.Forms.ListView()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.List3 = New System.Windows.Forms.ListBox()
        Me.List4 = New System.Windows.Forms.ListBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Check2
        '
        Me.Check2.Location = New System.Drawing.Point(12, 8)
        Me.Check2.Name = "Check2"
        Me.Check2.Size = New System.Drawing.Size(200, 22)
        Me.Check2.Text = "新しいプロセスを選択する"
        '
        'Check3
        '
        Me.Check3.Location = New System.Drawing.Point(220, 8)
        Me.Check3.Name = "Check3"
        Me.Check3.Size = New System.Drawing.Size(200, 22)
        Me.Check3.Text = "変化なしも表示する"
        '
        'CheckBox2
        '
        Me.CheckBox2.Location = New System.Drawing.Point(430, 8)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(400, 22)
        Me.CheckBox2.Text = "選択リストは終了のみ（ウィンドウ名を取得しない）"
        '
        'List1
        '
        Me.List1.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.List1.CheckOnClick = True
        Me.List1.IntegralHeight = False
        Me.List1.Location = New System.Drawing.Point(12, 36)
        Me.List1.Name = "List1"
        Me.List1.Size = New System.Drawing.Size(200, 560)
        '
        'ListView1
        '
        Me.ListView1.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Location = New System.Drawing.Point(220, 36)
        Me.ListView1.Name = "ListView1"
        Me.ListView1.Size = New System.Drawing.Size(770, 240)
        Me.ListView1.View = System.Windows.Forms.View.Details
        '
        'ListView2
        '
        Me.ListView2.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.ListView2.FullRowSelect = True
        Me.ListView2.Location = New System.Drawing.Point(220, 284)
        Me.ListView2.Name = "ListView2"
        Me.ListView2.Size = New System.Drawing.Size(770, 312)
        Me.ListView2.View = System.Windows.Forms.View.Details
        '
        '列見出し（WLVSet が書く 28 列）
        '
        For Each WHead As String In New String() {"時刻", "プロセス名", "PID", "メモリー-1", "メモリー-2", "状態", "変化分", "合計", _
                "メモリー使用率", "物理メモリー合計", "物理メモリー空き", "ページファイル合計", "ページファイル空き", "仮想メモリー合計", "仮想メモリー空き", _
                "ページフォルト数", "最大ワーキングセット", "最大ページプール", "ページプール", "最大非ページプール", "非ページプール", "ページファイル使用量", "最大ページファイル使用量", _
                "ネット状況警告", "ウィンドウ名", "説明", "著作権", "バージョン"}
            Me.ListView1.Columns.Add(WHead, 90)
            Me.ListView2.Columns.Add(WHead, 90)
        Next
        '
        'Label1
        '
        Me.Label1.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Location = New System.Drawing.Point(12, 604)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(978, 22)
        '
        'List3
        '
        Me.List3.Name = "List3"
        Me.List3.Visible = False
        '
        'List4
        '
        Me.List4.Name = "List4"
        Me.List4.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(1000, 636)
        Me.Controls.Add(Me.Check2)
        Me.Controls.Add(Me.Check3)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.List1)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.ListView2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.List3)
        Me.Controls.Add(Me.List4)
        Me.Name = "Form1"
        Me.Text = "メモリーＶＩＥＷ"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Check2 As System.Windows.Forms.CheckBox
    Friend WithEvents Check3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents List1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents ListView2 As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents List3 As System.Windows.Forms.ListBox
    Friend WithEvents List4 As System.Windows.Forms.ListBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
