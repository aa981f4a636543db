' 代替品: VB6 互換ライブラリ（Microsoft.VisualBasic.Compatibility.VB6）の置き換え。
' このマシンでは入手できないため、Module1 が呼ぶメンバーだけを持つ。
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        'リストボックスの項目の文字列を返す
        Public Function GetItemString(ByVal LB As System.Windows.Forms.ListBox, ByVal Index As Integer) As String
            Return LB.GetItemText(LB.Items(Index))
        End Function

        'VB の Format と同じ書式で文字列にする
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            ' The library's Format also takes first-day-of-week and first-week-of-year arguments.
            ' This stub has neither and passes the expression and style straight to
            ' Strings.Format.
            Return Microsoft.VisualBasic.Strings.Format(Expression, Style)
        End Function
    End Module

    '固定長文字列（常に指定の長さ、足りない分は空白）
    Public Class FixedLengthString
        Private m_Length As Integer
        Private m_Value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_Length = MaxChars
            Value = ""
        End Sub

        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal Val As String)
                m_Value = Microsoft.VisualBasic.Strings.Left(Val & Space(m_Length), m_Length)
            End Set
        End Property
    End Class

End Namespace
