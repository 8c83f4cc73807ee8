' Reads a map file in which each line is an address, a tab, then a file name, and turns each line
' into a MapData in List, keeping file order. Addresses may be decimal or "0x"-prefixed hex. File
' names are resolved against the map file's own folder and must exist. Addresses must not decrease
' from line to line. Any bad line raises ApplicationException with its line number, and the reader
' is closed in every case.
Namespace Join
Public Class MapFile
    Private _List As List(Of MapData)
    ''' <summary>
    ''' 取得します
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property List As List(Of MapData)
        Get
            Return _List
        End Get
    End Property

    Public Sub New(FileName As String)
        _List = New List(Of MapData)
        'プレイスホルダーの作成
        Dim ThePlaceHolder As String = System.IO.Path.GetDirectoryName(FileName)
        '行番号
        Dim LineCount As Integer = 0
        Dim sr As New System.IO.StreamReader(FileName)
        Try
            '固定変数
            'アドレス
            Dim NowAddress As ULong
            '前のアドレス
            Dim BeforeAddress As ULong
            'ロード
            Dim LoadData As String
            '置換されたファイル名
            Dim ToReplaceFileName As String
            Do While sr.Peek >= 0
                'ロード
                LoadData = sr.ReadLine
                LineCount += 1
                'タブの有無を調査
                If LoadData.IndexOf(vbTab) < 0 Then Throw New ApplicationException("行にタブが見つかりません" & vbTab _
                    & "行:" & LineCount)
                'データのロード
                Dim LoadDatas() As String = LoadData.Split(vbTab.ToCharArray, 2)
                Dim LoadAddress As String = LoadDatas(0)
                ' Split is limited to two parts, so a file name that contains more tabs stays
                ' whole; the tab check above guarantees that index 1 exists.
                Dim LoadFileName As String = LoadDatas(1)
                'データのパース
                If Not UInt64.TryParse(LoadAddress, NowAddress) Then
                    If LoadAddress.Length >= 3 AndAlso LoadAddress.ToLower.StartsWith("0x") Then
                        Try
                            ' Hex fallback, tried only when decimal parsing fails; for example,
                            ' "0x400" gives 1024.
                            NowAddress = Convert.ToInt64(LoadAddress.Substring(2), 16)
                        Catch ex As Exception
                            Throw New ApplicationException("アドレスは数字で書かなければなりません" & vbTab _
                                                           & "行:" & LineCount)
                        End Try
                    Else
                        Throw New ApplicationException("アドレスは数字で書かなければなりません" & vbTab _
                                                       & "行:" & LineCount)
                    End If
                End If
                'データ拡張
                ToReplaceFileName = System.IO.Path.Combine(ThePlaceHolder, LoadFileName)
                '取得したファイルが存在するか否か
                If Not My.Computer.FileSystem.FileExists(ToReplaceFileName) Then Throw New ApplicationException(
                                                         "ファイルが見つかりません" _
                                                         & vbTab & "行:" & LineCount)
                'アドレスの順番が正しいか否か
                If LineCount > 1 _
                    AndAlso BeforeAddress > NowAddress Then Throw New ApplicationException(
                    "アドレスの順番が不適切です")

                '完了
                'リストへの追加
                List.Add(New MapData(NowAddress, ToReplaceFileName))
                ' Kept for the ordering check on the next line; two equal consecutive addresses
                ' pass that check, while a smaller one throws.
                BeforeAddress = NowAddress
            Loop
        Catch ex As Exception
            Throw
        Finally
            sr.Close()
        End Try
    End Sub

End Class
End Namespace
