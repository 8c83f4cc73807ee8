Imports System.IO
Imports Xunit

''' <summary>
''' Runs the tool through Module1.Main in a fresh current directory, as a user starts it there.
''' </summary>
Public Class Module1Tests
    ''' <summary>
    ''' Each test gets its own random folder under the temp path, because xUnit builds a new
    ''' instance of the class for every test.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Dir)
        File.WriteAllBytes(Path.Combine(Dir, "a.bin"), New Byte() {1, 2})
    End Sub

    Private Function Run(Typed As String, ParamArray Args As String()) As String
        ' Main resolves relative paths against the current directory, so this must be set before
        ' the call.
        Directory.SetCurrentDirectory(Dir)
        Dim Printed As New StringWriter
        ' The typed text answers any console prompt Main shows.
        Console.SetIn(New StringReader(Typed))
        Console.SetOut(Printed)
        Join.Module1.Main(Args)
        Return Printed.ToString
    End Function

    <Fact>
    Public Sub JoinsByArgumentsWithZerosInTheGaps()
        Directory.CreateDirectory(Path.Combine(Dir, "map"))
        File.WriteAllBytes(Path.Combine(Dir, "map", "b.bin"), New Byte() {3})
        ' 0xC01 is 3073, so the second copy of b.bin starts at offset 3073 and the output ends at
        ' 3074 bytes.
        File.WriteAllText(Path.Combine(Dir, "map", "m.txt"), "0" & vbTab & "b.bin" & vbLf & "0xC01" & vbTab & "b.bin" & vbLf)
        ' A piece that another program holds open for reading alone is only read.
        Using Reader As FileStream = File.OpenRead(Path.Combine(Dir, "map", "b.bin"))
            Dim Printed As String = Run("", "-o", "out.bin", Path.Combine("map", "m.txt"))
            Assert.Equal(Dir & Environment.NewLine, Printed)
        End Using
        ' The array holds indices 0 through 3073, and every gap byte stays at its default of zero.
        Dim Expected(3073) As Byte
        Expected(0) = 3
        Expected(3073) = 3
        Assert.Equal(Expected, File.ReadAllBytes(Path.Combine(Dir, "out.bin")))
    End Sub

    <Fact>
    Public Sub AsksForTheMapPathWithoutAnArgument()
        File.WriteAllText(Path.Combine(Dir, "m.txt"), "2" & vbTab & "a.bin")
        ' With no arguments, the typed "m.txt" answers the prompt, and a.bin lands at offset 2
        ' after two zero bytes.
        Dim Printed As String = Run("m.txt" & vbLf)
        Assert.Contains("マップファイルのパスを入力してください", Printed)
        Assert.Equal(New Byte() {0, 0, 1, 2}, File.ReadAllBytes(Path.Combine(Dir, "a.out")))
    End Sub

    ''' <summary>
    ''' The last two cases place a.bin at 4 and then 2, which is descending, and at 0 and then 1,
    ''' which overlaps the two-byte a.bin.
    ''' </summary>
    <Theory>
    <InlineData(Nothing, "マップファイルが見つかりません")>
    <InlineData("0 a.bin", "行にタブが見つかりません" & vbTab & "行:1")>
    <InlineData("0xZZ" & vbTab & "a.bin", "アドレスは数字で書かなければなりません" & vbTab & "行:1")>
    <InlineData("-1" & vbTab & "a.bin", "アドレスは数字で書かなければなりません" & vbTab & "行:1")>
    <InlineData("0" & vbTab & "a.bin" & vbLf & "9" & vbTab & "c.bin", "ファイルが見つかりません" & vbTab & "行:2")>
    <InlineData("4" & vbTab & "a.bin" & vbLf & "2" & vbTab & "a.bin", "アドレスの順番が不適切です")>
    <InlineData("0" & vbTab & "a.bin" & vbLf & "1" & vbTab & "a.bin", "ファイルサイズが大きすぎます")>
    Public Sub PrintsTheErrorAndEndsNormally(Map As String, Message As String)
        ' Without a map text no map file is written.
        If Map IsNot Nothing Then File.WriteAllText(Path.Combine(Dir, "m.txt"), Map)
        Dim Printed As String = Run("", "m.txt")
        ' The current directory is printed first, then the message, with no exception escaping
        ' Main.
        Assert.Equal(Dir & Environment.NewLine & Message & Environment.NewLine, Printed)
    End Sub
End Class
