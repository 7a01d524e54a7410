''' <summary>
''' cls_PELNOTRA を呼出し側と同じく使うテスト。
''' システムフォルダの ItIsNothing.dat (Mono では /ItIsNothing.dat) とカレントフォルダを使うので、一つのクラスにまとめて順に実行する。
''' </summary>
Public Class cls_PELNOTRATests
    Implements IDisposable

    ''' <summary>
    ''' Restored in Dispose, because New moves the current directory to m_strDir, where the tests
    ''' write DemoDB.ini.
    ''' </summary>
    Private ReadOnly m_strOldDir As String = Directory.GetCurrentDirectory()
    Private ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' SAVE writes here, and read() with no path reads here.
    ''' </summary>
    Private ReadOnly m_strSystemFile As String = Environment.SystemDirectory & "\ItIsNothing.dat"
    ''' <summary>
    ''' SAVE also puts a copy here, and local mode looks here for win32sys.dll.
    ''' </summary>
    Private ReadOnly m_strAppPath As String = Path.GetDirectoryName(GetType(cls_PELNOTRA).Assembly.Location)

    Public Sub New()
        Directory.CreateDirectory(m_strDir)
        Directory.SetCurrentDirectory(m_strDir)
        ' Deleting the file first lets each test begin with no saved licence file.
        File.Delete(m_strSystemFile)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.SetCurrentDirectory(m_strOldDir)
        Directory.Delete(m_strDir, True)
        File.Delete(m_strSystemFile)
        File.Delete(Path.Combine(m_strAppPath, "ItIsNothing.dat"))
        File.Delete(Path.Combine(m_strAppPath, "win32sys.dll"))
    End Sub

    ''' <summary>会社CD、ライセンスを設定して SAVE() したファイル</summary>
    Private Function SavedFile(ByVal 会社CD As Integer, ByVal ライセンス As String) As String
        ' SAVE always targets m_strSystemFile, so moving the result away keeps later saves and
        ' path-less reads from seeing it.
        Dim cls As New cls_PELNOTRA
        cls.会社CD = 会社CD
        cls.ライセンス = ライセンス
        cls.SAVE()
        Dim strFile As String = Path.Combine(m_strDir, Path.GetRandomFileName())
        File.Move(m_strSystemFile, strFile)
        Return strFile
    End Function

    <Fact>
    Public Sub Read_RefusesMissingFile()
        Dim cls As New cls_PELNOTRA
        ' With no path, the missing system file gives the same message as a missing explicit path.
        Assert.False(cls.read())
        Assert.Equal("ライセンスファイルが見つかりません", cls.ErrMsg)
        Assert.False(cls.read(Path.Combine(m_strDir, "none.dat")))
        Assert.Equal("ライセンスファイルが見つかりません", cls.ErrMsg)
    End Sub

    <Fact>
    Public Sub Read_RefusesCompanyCodeAndLicenceCodeOfWrongForm()
        Dim cls As New cls_PELNOTRA
        ' Code 120 fails the company check, while 99 gets past it and fails only on the licence
        ' code.
        Assert.False(cls.read(SavedFile(120, "")))
        Assert.Equal("会社コードが不正なライセンスです", cls.ErrMsg)

        '長さ、ハイフン、8文字目と10文字目の数字
        For Each strCode As String In New String() {"ABCD-EFGH-IJ", "ABCDEFGHIJKLMN", "ABCD-EFGH-IJKL", "ABCD-EFG1-IJKL"}
            ' The codes are too short, lack hyphens, have letters at positions 8 and 10, and have
            ' a digit at position 8 only.
            Assert.False(cls.read(SavedFile(99, strCode)), strCode)
            Assert.Equal("ライセンスコードが不正です", cls.ErrMsg)
        Next
    End Sub

    <Fact>
    Public Sub Read_LocalReadsWin32sysInAppPath()
        Dim cls As New cls_PELNOTRA
        cls.ライセンスLocal = True
        ' No win32sys.dll exists yet, so the read reports a missing file.
        Assert.False(cls.read())
        Assert.Equal("ライセンスファイルが見つかりません", cls.ErrMsg)

        File.Copy(SavedFile(0, "ABCD-EFGH-IJKL"), Path.Combine(m_strAppPath, "win32sys.dll"))
        ' The licence-code error, not a missing file, shows that local mode reads win32sys.dll and
        ' ignores the argument.
        Assert.False(cls.read(Path.Combine(m_strDir, "none.dat")))
        Assert.Equal("ライセンスコードが不正です", cls.ErrMsg)
    End Sub

    <Fact>
    Public Sub Demo_ReadsDemoDBIni()
        File.WriteAllText("DemoDB.ini", "[DEMO]" & vbCrLf & "会社CD=7" & vbCrLf & "DB=server=demo;Database=D;" & vbCrLf & "TITLE=販売" & vbCrLf)
        Dim cls As New cls_PELNOTRA
        cls.DEMO = True
        Assert.True(cls.read())
        Assert.Equal("", cls.ErrMsg)
        Assert.Equal(7, cls.会社CD)
        ' Demo mode fixes ライセンス to "DEMO" and 端末No to 1, and appends 体験版 to TITLE.
        Assert.Equal("DEMO", cls.ライセンス)
        Assert.Equal("server=demo;Database=D;", cls.ConnectionString)
        Assert.Equal(1, cls.端末No)
        Assert.Equal("販売体験版", cls.AppName)
    End Sub

    <Fact>
    Public Sub Demo_TakesOnlyTheDemoSectionAndRefusesWithoutIni()
        Dim cls As New cls_PELNOTRA
        cls.DEMO = True
        Assert.False(cls.read())
        Assert.Equal("ライセンスファイルが見つかりません", cls.ErrMsg)

        File.WriteAllText("DemoDB.ini", "[OTHER]" & vbCrLf & "会社CD=5" & vbCrLf & "TITLE=X" & vbCrLf & "[DEMO]" & vbCrLf & "DB=server=demo;" & vbCrLf)
        ' Keys that appear only under [OTHER] are ignored, so 会社CD stays 0 and AppName is just
        ' 体験版.
        Assert.True(cls.Demo_Read())
        Assert.Equal(0, cls.会社CD)
        Assert.Equal("体験版", cls.AppName)
    End Sub

    <Fact>
    Public Sub Save_WritesXmlWithSchemaAndCopy_Kill_DeletesIt()
        Dim cls As New cls_PELNOTRA
        cls.会社CD = 3
        cls.ライセンス = "ABC"
        cls.ConnectionString = "server=s;Database=d;"
        cls.端末No = 2
        cls.AppName = "販売"
        cls.SAVE()

        Dim strXml As String = File.ReadAllText(m_strSystemFile)
        Assert.Contains("<xs:schema", strXml)
        For Each strValue As String In New String() {"<CmpCD>3</CmpCD>", "<LicCD>ABC</LicCD>", "<dbPath>server=s;Database=d;</dbPath>", "<clientNo>2</clientNo>", "<AppName>販売</AppName>"}
            Assert.Contains(strValue, strXml)
        Next
        ' The copy in the application folder is byte-for-byte identical.
        Assert.Equal(strXml, File.ReadAllText(Path.Combine(m_strAppPath, "ItIsNothing.dat")))

        Dim clsRead As New cls_PELNOTRA
        Assert.False(clsRead.read())
        ' Company 3 passes, but licence "ABC" fails the format check.
        Assert.Equal("ライセンスコードが不正です", clsRead.ErrMsg)

        cls.KILL()
        Assert.False(File.Exists(m_strSystemFile))
    End Sub
End Class
