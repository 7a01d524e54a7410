''' <summary>
''' 共通関数
''' </summary>
Public Class cls_PelnotraCommonFunction

    ''' <summary>
    ''' プログラムのフォルダ(末尾に区切り文字なし)
    ''' </summary>
    Public ReadOnly Property AppPath() As String
        Get
            ' Location is that of the assembly containing this class, which need not be the
            ' started executable.
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    ''' <summary>
    ''' ファイルの存在確認
    ''' </summary>
    Public Function IsFileExists(ByVal FileName As String, ByVal FolderName As String) As Boolean
        ' If FileName is rooted, Path.Combine ignores FolderName and checks FileName alone.
        Return System.IO.File.Exists(System.IO.Path.Combine(FolderName, FileName))
    End Function
End Class
