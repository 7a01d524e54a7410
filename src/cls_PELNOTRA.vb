Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Windows.Forms
Imports System.Reflection

Public Class cls_PELNOTRA

#Region "構造体"
    ''' <summary>
    ''' Holds every setting the class reads, writes and exposes, so all the properties, read,
    ''' Demo_Read, SAVE and KILL share one copy of the state.
    ''' </summary>
    Private Structure STRUCT_LOCAL
        ''' <summary>
        ''' Declared without a type, so it is Object. The constructor fills it with the system
        ''' directory, and it is used only to build strFilePath.
        ''' </summary>
        Dim strSystemDirectory
        Dim strFilePath As String                   'xmlの保存先
        Dim strConnectionString As String           '接続文字列
        Dim int会社CD As Integer                    '会社CD
        Dim strAppTitle As String                   'アプリケーション名
        Dim strライセンス As String
        Dim int端末No As Integer                     '端末ナンバー
        Dim strErrMsg As String
        ''' <summary>
        ''' Holds one table named "pelnotra" that is built in the constructor. read fills it from
        ''' the file, and SAVE writes its first row back to disk.
        ''' </summary>
        Dim ds As DataSet

        Dim blnDEMO As Boolean                         'デモのフラグのみ設定可能
        ''' <summary>
        ''' When True, read ignores both the passed path and strFilePath and reads win32sys.dll from
        ''' the application path instead.
        ''' </summary>
        Dim blnライセンスLocal As Boolean

    End Structure

    ''' <summary>
    ''' The single instance of the structure. Because it is a structure held in a field, the With
    ''' block in New and the assignments below change this field directly.
    ''' </summary>
    Private m_Local As STRUCT_LOCAL
    Private m_clsICF As New cls_PelnotraCommonFunction
    Private m_clsLog As New cls_Log
#End Region

#Region "プロパティ"

    ''' <summary>
    ''' 会社CD
    ''' </summary>
    Public Property 会社CD() As Integer
        Get
            Return m_Local.int会社CD
        End Get
        Set(ByVal Value As Integer)
            m_Local.int会社CD = Value
        End Set
    End Property

    ''' <summary>
    ''' ライセンスコード
    ''' </summary>
    Public Property ライセンス() As String
        Get
            Return m_Local.strライセンス
        End Get
        Set(ByVal Value As String)
            m_Local.strライセンス = Value
        End Set
    End Property

    ''' <summary>
    ''' 接続文字列
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return m_Local.strConnectionString
        End Get
        Set(ByVal Value As String)
            m_Local.strConnectionString = Value
        End Set
    End Property

    ''' <summary>
    ''' 端末CD
    ''' </summary>
    Public Property 端末No() As Integer
        Get
            Return m_Local.int端末No
        End Get
        Set(ByVal Value As Integer)
            m_Local.int端末No = Value
        End Set
    End Property

    ''' <summary>
    ''' アプリケーション名称
    ''' </summary>
    Public Property AppName() As String
        Get
            Return m_Local.strAppTitle
        End Get
        Set(ByVal Value As String)
            m_Local.strAppTitle = Value
        End Set
    End Property

    ''' <summary>
    ''' エラーメッセージ
    ''' </summary>
    Public ReadOnly Property ErrMsg() As String
        Get
            Return m_Local.strErrMsg
        End Get
    End Property

    ''' <summary>
    ''' 体験版認定
    ''' </summary>
    Public Property DEMO() As Boolean
        Get
            Return m_Local.blnDEMO
        End Get
        Set(ByVal Value As Boolean)
            m_Local.blnDEMO = Value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before read is called to take effect, since read checks it only at the start.
    ''' </summary>
    Public Property ライセンスLocal() As Boolean
        Get
            Return m_Local.blnライセンスLocal
        End Get
        Set(ByVal Value As Boolean)
            m_Local.blnライセンスLocal = Value
        End Set
    End Property

#End Region

#Region "xmlファイルの読込"
    ''' <summary>
    ''' xmlデータの取得
    ''' </summary>
    Public Function read(Optional ByVal FilePath As String = "") As Boolean

        Dim 会社CD As Integer = 0
        Dim 端末NO As Integer
        Dim ライセンス As String = String.Empty
        Dim 接続文字列 As String = String.Empty
        Dim 端末CD As Integer = 0
        Dim アプリケーション名称 As String = String.Empty
        Dim flgReadOK As Boolean = False

        ' An empty argument falls back to the default file in the system directory that New sets
        ' up.
        If FilePath = "" Then
            FilePath = m_Local.strFilePath
        End If

        ' This check runs after the fallback, so it overrides even a path the caller passed in.
        If m_Local.blnライセンスLocal = True Then
            FilePath = m_clsICF.AppPath & "\win32sys.dll"
        End If

        m_Local.strErrMsg = ""

        ' Clears the rows so that the rows ReadXml loads become row 0 onward, rather than being
        ' appended after the constructor's default row.
        m_Local.ds.Tables(0).Rows.Clear()

        ' If the file is missing and DEMO is False, the function returns False with the message
        ' set and leaves the table empty.
        If m_clsICF.IsFileExists(FilePath, "") = False Then
            m_Local.strErrMsg = "ライセンスファイルが見つかりません"
            If m_Local.blnDEMO = True Then
                flgReadOK = Demo_Read()
            End If
        Else
            Dim sr As StreamReader
            sr = New StreamReader(FilePath, Encoding.Default)
            m_Local.ds.ReadXml(sr)
            'とりあえず最初のパラメータのみ取得する
            sr.Close()
            sr.Dispose()
            sr = Nothing

            Dim dt As DataTable = m_Local.ds.Tables("pelnotra")

            ' Company codes outside 0 to 99 are rejected. Each Exit Function below returns False,
            ' because flgReadOK is never returned on that path, and it leaves the m_Local settings
            ' untouched.
            If 0 <= dt.Rows(0).Item("CmpCD") And dt.Rows(0).Item("CmpCD") <= 99 Then
                会社CD = CInt(dt.Rows(0).Item("CmpCD"))
            Else
                m_Local.strErrMsg = "会社コードが不正なライセンスです"
                Exit Function
            End If

            ライセンス = dt.Rows(0).Item("LicCD").ToString

            ' The code must be 14 characters with dashes and exactly 12 once the dashes are
            ' removed, so it needs exactly two dashes.
            If ライセンス.Length <> 14 Then
                m_Local.strErrMsg = "ライセンスコードが不正です"
                Exit Function
            End If

            ライセンス = ライセンス.Replace("-", "")

            If ライセンス.Length <> 12 Then
                m_Local.strErrMsg = "ライセンスコードが不正です"
                Exit Function
            End If

            ' The terminal number is built from the stripped characters at index 7 and 9. For
            ' example, "1234-5678-9012" becomes "123456789012", which gives '8' and '0', so
            ' Val("80") = 80.
            If Not IsNumeric(ライセンス.Substring(7, 1).ToString) Then
                m_Local.strErrMsg = "ライセンスコードが不正です"
                Exit Function
            End If

            If Not IsNumeric(ライセンス.Substring(9, 1).ToString) Then
                m_Local.strErrMsg = "ライセンスコードが不正です"
                Exit Function
            End If

            端末NO = Val(ライセンス.Substring(7, 1).ToString & ライセンス.Substring(9, 1).ToString)

            接続文字列 = dt.Rows(0).Item("dbPath").ToString
            ' A blank or whitespace-only dbPath fails the read.
            If 接続文字列.Trim.Length = 0 Then
                m_Local.strErrMsg = "データベース接続文字列が設定されていません"
                Exit Function
            End If

            ' The ClientNo in the file must equal the number taken from the license code, which
            ' ties each file to one terminal.
            If dt.Rows(0).Item("ClientNo") <> 端末NO Then
                m_Local.strErrMsg = "ライセンスエラー"
                Exit Function
            End If
            アプリケーション名称 = CType(dt.Rows(0).Item("AppName"), String)

            ライセンス = dt.Rows(0).Item("LicCD").ToString

            dt = Nothing

            ' Values are copied into m_Local only after every check passes. The license stored
            ' here is the original text from the file, with its dashes, because LicCD was read
            ' again just above.
            m_Local.int会社CD = 会社CD
            m_Local.strライセンス = ライセンス
            m_Local.strConnectionString = 接続文字列
            m_Local.int端末No = 端末NO
            m_Local.strAppTitle = アプリケーション名称

            flgReadOK = True

        End If

        ' True only when all checks passed, or when the demo fallback succeeded.
        Return flgReadOK
    End Function

    ''' <summary>
    ''' 体験版実行時にxmlファイルがない場合の設定ファイル読込
    ''' </summary>
    Public Function Demo_Read() As Boolean

        Dim 会社CD As Integer = 0
        Dim 端末NO As Integer
        Dim ライセンス As String = String.Empty
        Dim 接続文字列 As String = String.Empty
        Dim 端末CD As Integer = 0
        Dim アプリケーション名称 As String = String.Empty
        Dim flgReadOK As Boolean = False

        Dim strFileName As String

        ' A relative file name, so it is looked up through m_clsICF and m_clsLog rather than under
        ' the application path used by read.
        strFileName = "DemoDB.ini"

        m_Local.strErrMsg = ""

        m_Local.ds.Tables(0).Rows.Clear()

        ' On success the company code comes from key 会社CD (a non-numeric value gives 0 through
        ' Val), the license is fixed to "DEMO", the terminal is 1, and "体験版" is appended to the
        ' title.
        If m_clsICF.IsFileExists(strFileName, "") = False Then
            m_Local.strErrMsg = "ライセンスファイルが見つかりません"
        Else
            会社CD = CInt(Val(m_clsLog.LogFileRead("DEMO", "会社CD", "0", strFileName)))
            ライセンス = "DEMO"
            端末No = 1
            接続文字列 = m_clsLog.LogFileRead("DEMO", "DB", "", strFileName)
            アプリケーション名称 = m_clsLog.LogFileRead("DEMO", "TITLE", "", strFileName) & "体験版"

            ' Unlike read, there are no range or format checks here. Whatever the ini file holds
            ' is stored as it is.
            m_Local.int会社CD = 会社CD
            m_Local.strライセンス = ライセンス
            m_Local.strConnectionString = 接続文字列
            m_Local.int端末No = 端末No
            m_Local.strAppTitle = アプリケーション名称

            flgReadOK = True
        End If

        Return flgReadOK
    End Function
#End Region

#Region "xmlファイルの作成"
    ''' <summary>
    ''' xmlファイルの作成
    ''' </summary>
    Public Function SAVE() As Boolean

        'データ格納部 
        m_Local.ds.Tables(0).Rows(0).Item("CmpCD") = m_Local.int会社CD
        ' Writes the current settings into row 0, which has to exist. The constructor adds it, and
        ' a successful read replaces it with the file's first row.
        m_Local.ds.Tables(0).Rows(0).Item("LicCD") = m_Local.strライセンス
        m_Local.ds.Tables(0).Rows(0).Item("dbPath") = m_Local.strConnectionString
        m_Local.ds.Tables(0).Rows(0).Item("clientNo") = m_Local.int端末No
        m_Local.ds.Tables(0).Rows(0).Item("AppName") = m_Local.strAppTitle


        Dim sw As StreamWriter
        sw = New StreamWriter(m_Local.strFilePath, False, Encoding.Default)
        ' WriteSchema embeds the column types, so that a later ReadXml restores CmpCD and clientNo
        ' as integers.
        m_Local.ds.WriteXml(sw, XmlWriteMode.WriteSchema)
        sw.Close()
        sw.Dispose()
        sw = Nothing

        'バックアップファイルの生成
        Dim s_Dir As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' A second copy with the same name is written next to the executing assembly. KILL removes
        ' only the copy at strFilePath.
        Dim m_sw As New StreamWriter(s_Dir & "\ItIsNothing.dat", False, Encoding.Default)
        m_Local.ds.WriteXml(m_sw, XmlWriteMode.WriteSchema)
        m_sw.Close()
        m_sw.Dispose()
        m_sw = Nothing

    End Function
#End Region

    ''' <summary>
    ''' xmlファイルの破棄
    ''' </summary>
    Public Function KILL() As Boolean
        ' Deletes only the file at strFilePath. Errors such as a missing file or denied access are
        ' shown in a message box instead of being thrown.
        Dim fi As New System.IO.FileInfo(m_Local.strFilePath)
        Try
            fi.Delete()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        fi = Nothing
    End Function

    Public Sub New()

        With m_Local
            .strSystemDirectory = System.Environment.SystemDirectory
            ' strFilePath is the default location used by SAVE, by KILL and by read when no path
            ' is passed.
            .strFilePath = .strSystemDirectory & "\ItIsNothing.dat"     '固有ファイルなのがバレないように拡張子を変更

            .int会社CD = 0
            .strライセンス = ""
            ' A connection string with empty server and database values, kept until read or
            ' Demo_Read replaces it.
            .strConnectionString = "server=;Integrated Security=False;Database=;"
            .int端末No = 1
            .strAppTitle = ""
            .strErrMsg = ""
            .ds = New DataSet

            ' The column names here must match the names that read and SAVE use for row 0.
            Dim d_table As DataTable = .ds.Tables.Add("pelnotra")
            d_table.Columns.Add("CmpCD", Type.GetType("System.Int32"))
            d_table.Columns.Add("LicCD", Type.GetType("System.String"))
            d_table.Columns.Add("dbPath", Type.GetType("System.String"))
            d_table.Columns.Add("clientNo", Type.GetType("System.Int32"))
            d_table.Columns.Add("AppName", Type.GetType("System.String"))
            ' Adds one row of default values, so that SAVE can write row 0 even if read was never
            ' called.
            d_table.Rows.Add(New Object() {.int会社CD, .strライセンス, .strConnectionString, .int端末No, .strAppTitle})

        End With

    End Sub
End Class
