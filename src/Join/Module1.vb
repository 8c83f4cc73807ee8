' Console entry point that joins several files into one output as a map file directs. Main
' resolves the map file from the arguments or from a console prompt. It takes the output name from
' "-o", defaulting to "a.out" in the current directory, builds a MapFile and passes it to Join.
' Join writes each entry's bytes at its address and fills gaps with zero bytes, so each file
' starts at the offset its map line gives. Main catches every exception and prints only its
' message.
Namespace Join
Module Module1
    ''' <summary>
    ''' 起動時の入り口です
    ''' </summary>
    ''' <param name="StrArg"></param>
    ''' <remarks></remarks>
    Sub Main(ByVal StrArg() As String)
        Try
            'マップファイルの取得用オブジェクト
            Dim Arg As New Arg(StrArg)
            ' Echoes the directory that relative map and output names are resolved against below.
            Console.WriteLine(System.IO.Directory.GetCurrentDirectory)
            Dim MapFileName As String = GetMapFileName(Arg)
            Dim OutputFileName As String = Arg.OutputFileName
            If String.IsNullOrEmpty(OutputFileName) Then
                OutputFileName = "a.out"
            End If
            Dim ThePlaceHolder As String = System.IO.Directory.GetCurrentDirectory & "\"
            ' Path.Combine returns the second path unchanged when it is rooted, so an absolute
            ' "-o" value is used as given.
            OutputFileName = System.IO.Path.Combine(ThePlaceHolder, OutputFileName)
            '繋げる
            Dim TheMapFile As New MapFile(MapFileName)
            Join(OutputFileName, TheMapFile)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' マップファイルのファイル名を取得します
    ''' </summary>
    ''' <param name="arg">引数のデータです</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMapFileName(arg As Arg) As String
        ' Both branches resolve the name against the current directory, not the map or executable
        ' folder. Both throw when the file is missing instead of returning Nothing.
        If Not String.IsNullOrEmpty(arg.InputFileName) Then
            Dim ThePlaceHolder As String = System.IO.Directory.GetCurrentDirectory & "\"
            Dim MapFileName As String = System.IO.Path.Combine(ThePlaceHolder, arg.InputFileName)
            If My.Computer.FileSystem.FileExists(MapFileName) Then
                Return MapFileName
            Else
                Throw New ApplicationException("マップファイルが見つかりません")
            End If
        Else
            '入力する
            Console.WriteLine("マップファイルのパスを入力してください")
            'パスファイルの取得
            Dim MapFileName As String = Console.ReadLine
            Dim ThePlaceHolder As String = System.IO.Directory.GetCurrentDirectory & "\"
            Dim MapFilePath As String = System.IO.Path.Combine(ThePlaceHolder, MapFileName)
            If My.Computer.FileSystem.FileExists(MapFilePath) Then
                Return MapFilePath
            Else
                Throw New ApplicationException("マップファイルが見つかりません")
            End If
        End If
    End Function
    ''' <summary>
    ''' ファイルをマップファイルに基づいて繋げます
    ''' </summary>
    ''' <param name="MapFile"></param>
    ''' <remarks></remarks>
    Public Sub Join(FileName As String, MapFile As MapFile)
        ' FileMode.Create overwrites an existing output file. NowDataLenght counts the bytes
        ' written so far, which is also the current output offset.
        Dim sw As New System.IO.FileStream(FileName, System.IO.FileMode.Create)
        Try
            '現在のデータの大きさ
            Dim NowDataLenght As ULong = 0
            '読み込み用バイトデータ
            Dim LoadBytes() As Byte
            Dim sr As System.IO.FileStream
            ' Each entry gets a fresh 1024-byte buffer, used first for zero padding and then for
            ' copying. An address below the current offset throws, because the previous file
            ' already runs past it. An address equal to the offset writes no padding.
            For i As Integer = 0 To MapFile.List.Count - 1
                '常に初期化
                ReDim LoadBytes(1023)
                'データをスキマなく配置できるかの判定
                If MapFile.List(i).Address > NowDataLenght Then
                    '空白埋め
                    Array.Clear(LoadBytes, 0, LoadBytes.Length)
                    '現在のデータの位置をインクリメントしてく
                    Do While True
                        '1024を超える場合
                        If MapFile.List(i).Address - NowDataLenght > LoadBytes.Length Then
                            '1024ずつ書き込み
                            sw.Write(LoadBytes, 0, LoadBytes.Length)
                            NowDataLenght += LoadBytes.Length
                        Else
                            ' Writes the rest of the gap in one step; for example, address 3000
                            ' with 0 bytes written gives two full 1024-byte blocks, then 952
                            ' bytes, ending exactly at 3000.
                            sw.Write(LoadBytes, 0, CInt(MapFile.List(i).Address - NowDataLenght))
                            NowDataLenght += MapFile.List(i).Address - NowDataLenght
                            Exit Do
                        End If
                    Loop
                ElseIf MapFile.List(i).Address < NowDataLenght Then
                    'ファイルサイズが大きい場合
                    Throw New ApplicationException("ファイルサイズが大きすぎます")
                End If
                'ファイルのロード
                sr = New System.IO.FileStream(MapFile.List(i).FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                ' Copies the file in reads of up to 1024 bytes until Read returns 0, advancing the
                ' offset by the count actually read; the input stream is closed even if a read or
                ' write fails.
                Try
                    Dim LoadedSize As Integer
                    Do While True
                        '一度ロード
                        LoadedSize = sr.Read(LoadBytes, 0, LoadBytes.Length)
                        'ファイルの終了
                        If LoadedSize = 0 Then Exit Do
                        '書き込み
                        sw.Write(LoadBytes, 0, LoadedSize)
                        NowDataLenght += LoadedSize
                    Loop
                Catch ex As Exception
                    Throw
                Finally
                    sr.Close()
                End Try
            Next
        Catch ex As Exception
            Throw
        Finally
            ' The output stream is closed on both success and failure, so a failed run leaves a
            ' partly written file.
            sw.Close()
        End Try
    End Sub
End Module
End Namespace
