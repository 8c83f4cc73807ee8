' Wraps the raw command-line array and picks out two values from it. OutputFileName is the element
' right after the first argument that trims to "-o". InputFileName is the first argument that does
' not start with "-" after trimming. Each argument starting with "-" makes it skip both that
' argument and the one after it.
Namespace Join
Public Class Arg
    Private _StrArgs As String()

    Public Sub New(Args As String())
        _StrArgs = Args
    End Sub
    ''' <summary>
    ''' 引数の配列を取得します
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StrArgs As String()
        Get
            Return _StrArgs
        End Get
    End Property
    ''' <summary>
    ''' 出力ファイル名を取得します
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property OutputFileName As String
        Get
            If StrArgs Is Nothing OrElse StrArgs.Count < 0 Then Return Nothing
            ' The search below stops at the second-to-last element, so a trailing "-o" with no
            ' value after it is never matched and Nothing is returned.
            Dim OutputFileNameIndex As Integer = -1
            '後ろから2番目のデータまで繰り返し
            For i As Integer = 0 To StrArgs.Length - 2
                If StrArgs(i).Trim = "-o" Then
                    OutputFileNameIndex = i '位置を保存
                    'Returnすればいいが、後の処理に支障をきたすため
                    Exit For
                End If
            Next
            '位置が無い場合はNothingを返す
            If OutputFileNameIndex < 0 Then Return Nothing
            ' For {"-o","x.bin","m.txt"} this returns "x.bin".
            Return StrArgs(OutputFileNameIndex + 1)
        End Get
    End Property
    ''' <summary>
    ''' 入力ファイル名を取得します
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InputFileName As String
        Get
            If StrArgs Is Nothing OrElse StrArgs.Count < 0 Then Return Nothing
            For i As Integer = 0 To StrArgs.Length - 1
                '入力ファイル名が無いか判定(-で始まるか否か)
                If StrArgs(i).Trim.StartsWith("-") Then
                    ' This increment plus the loop's own step skips both the option and its value,
                    ' so {"-o","x.bin","m.txt"} returns "m.txt" and not "x.bin".
                    i += 1
                Else
                    Return StrArgs(i)
                End If
            Next
            ' Reached when every element is an option or an option value, and on an empty array;
            ' the caller then prompts for the map file instead.
            Return Nothing
        End Get
    End Property
End Class
End Namespace
