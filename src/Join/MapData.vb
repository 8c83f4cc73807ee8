' Holds one map entry: the byte offset in the output where a file's contents must begin, and the
' full path of that file as resolved by MapFile.
Namespace Join
Public Structure MapData
    Private _Address As ULong
    ''' <summary>
    ''' アドレスを取得または設定します
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Address As ULong
        Get
            Return _Address
        End Get
        Set(value As ULong)
            _Address = value
        End Set
    End Property
    Private _FileName As String
    ''' <summary>
    ''' ファイル名を取得または設定します
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property FileName As String
        Get
            Return _FileName
        End Get
        Set(value As String)
            _FileName = value
        End Set
    End Property
    ''' <summary>
    ''' The address goes straight into its field while the file name goes through its property, but
    ''' both end up in the backing fields.
    ''' </summary>
    Public Sub New(Address As ULong, FileName As String)
        _Address = Address
        Me.FileName = FileName
    End Sub
End Structure
End Namespace
