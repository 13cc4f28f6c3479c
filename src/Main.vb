Imports CDO
Imports ADODB
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Diagnostics
Imports System.Reflection
Imports System.Data
Imports System.Xml
Imports Microsoft.VisualBasic
Imports Microsoft.Win32

''' <summary>
''' Archives the page shown in the foreground browser window as a single MHT file, or opens frmMain
''' when the foreground window is anything else. Main first runs a once-a-day update check, which
''' may start a downloaded updater and end startup. It then builds a file name from the window title
''' and walks the browser's child windows down to the address bar's Edit control to read the URL.
''' EternalWeb picks the target path from a save dialog or the SaveFolder registry value, and CDO
''' fetches and saves the page; for two specific COM error codes it retries from a plain HTML copy.
''' Main sets the public fields pstrUrl and pstrFileName, which the archive headers and the regex
''' evaluators later read.
''' </summary>
Module Main

#Region "定数定義"
    '各種定数
    Public Const pstrTitle As String = "Webよ止まれ ～EternalWeb～"
#End Region

#Region "定数定義"
    'レジストリ
    Public Const pstrRegPath As String = "SOFTWARE\EternalWeb"
    'Webページ
    Public Const pstrSitePath As String = "http://downloads.example/"
#End Region

#Region "変数定義"
    '各種変数定義
    Public pstrUrl As String
    Public pstrSaveFolder As String
    Public pstrFileName As String
    Public pstrData As String
    Public pstrHtmlBody As String
    Public pstrGetHtmlBody As String
#End Region

#Region "API定義"
    Private Const WM_GETTEXT As Integer = &HD
    Public Declare Function GetForegroundWindow Lib "USER32" () As Integer
    ''' <summary>
    ''' vbNullString for the window name makes the search match by class only. A result of 0 means
    ''' no match, and passing 0 as the parent to the next call searches the desktop's children
    ''' instead.
    ''' </summary>
    Public Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1 As Integer, ByVal hWnd2 As Integer, ByVal lpsz1 As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpsz2 As String) As Integer
    ''' <summary>
    ''' Writes the class name into the caller's preallocated buffer and returns the number of
    ''' characters copied, which Main uses to trim the padding.
    ''' </summary>
    Public Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As Integer, ByVal lpClassName As String, ByVal nMaxCount As Integer) As Integer
    '====================================================================
    ' Win API Call
    '====================================================================
    Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" _
        (ByVal hWnd As Integer, _
        ByVal Msg As Integer, _
        ByVal wParam As Integer, _
        ByVal lParam As String) As Integer
#End Region

#Region "main0"
    ''' <summary>
    ''' Walks the same chain as GetEditHdl (WorkerW, ReBarWindow32, Address Band Root only when the
    ''' version is above 7, then Edit), but starts from a fixed handle value and keeps the result
    ''' only in a local variable.
    ''' </summary>
    Public Sub main0()
        ' ウインドウハンドルを追加
        ' ヘルプバー
        Dim hFrame As Integer           ' 現在表示されているフレーム
        Dim hHelpBar As Integer         ' ヘルプバー
        Dim strWorkerW As String
        Dim strReBarWindow32 As String
        Dim strAddressBand As String
        Dim strEdit As String

        hFrame = 2628632
        strWorkerW = "WorkerW"
        hHelpBar = FindWindowEx(hFrame, 0&, strWorkerW, vbNullString)
        strReBarWindow32 = "ReBarWindow32"
        hHelpBar = FindWindowEx(hHelpBar, 0&, strReBarWindow32, vbNullString)
        '------------
        ' IE8対応
        '------------
        If GetIEVersion() > 7 Then

            ' アドレスバー "Address Band Root"
            strAddressBand = "Address Band Root"
            ' From version 8 on, the address band sits between the rebar and the edit box, so it
            ' is added to the chain.
            hHelpBar = FindWindowEx(hHelpBar, 0&, strAddressBand, vbNullString)
        End If
        strEdit = "Edit"
        hHelpBar = FindWindowEx(hHelpBar, 0&, strEdit, vbNullString)
    End Sub
#End Region

#Region " 起動 (エントリーポイント)"
    ''' <summary>
    ''' SaveFileDialog and the CDO COM objects need a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Public Sub Main(ByVal strCmdArgs() As String)
        Dim intLen As Integer
        Dim intHdl As Integer
        Dim strClass As String
        Dim intEditHdl As Integer
        Dim strEdit As String
        Dim frm As frmMain
        Dim blnResult As Boolean


        ' CheckVersion returns True only after it has started the updater process, and startup
        ' then ends here.
        blnResult = CheckVersion(pstrXmlPath, pstrUpdaterUrl, pstrUpdaterPath, pstrAppPath, pstrAppUrl)

        If blnResult = True Then
            Exit Sub
        End If

        ' Removes an updater left over from an earlier update; any failure to delete it is ignored
        ' so startup continues.
        Try
            If System.IO.File.Exists(pstrUpdaterPath) Then
                'ファイルが存在している場合
                Kill(pstrUpdaterPath)
            End If
        Catch
            '例外が発生した
        End Try

        ' The window that is active at launch decides the mode below.
        intHdl = GetForegroundWindow()
        ' A 255-space buffer for GetClassName, trimmed to the returned length. A failed call
        ' returns 0, which leaves the class empty and sends execution to the form branch.
        strClass = Space(255)
        intLen = GetClassName(intHdl, strClass, Len(strClass))
        strClass = Left(strClass, intLen)

        ' On the first run SaveFolder defaults to the desktop. A missing value comes back as
        ' Nothing, which equals "" in a VB string comparison.
        If GetRegistry("SaveFolder") = "" Then
            SetRegistry("SaveFolder", System.Environment.GetFolderPath(System.Environment.SpecialFolder.DesktopDirectory))
        End If

        '種類別処理
        If strClass = "IEFrame" Then
            ' The title, minus the browser's suffix, becomes the base file name. Each character
            ' removed below is forbidden in Windows file names, e.g. "A: B?" becomes "A B".
            pstrFileName = GetWindowText(intHdl)
            pstrFileName = Replace(pstrFileName, " - Microsoft Internet Explorer", "")
            pstrFileName = Replace(pstrFileName, "\", "")
            pstrFileName = Replace(pstrFileName, "/", "")
            pstrFileName = Replace(pstrFileName, ":", "")
            pstrFileName = Replace(pstrFileName, "*", "")
            pstrFileName = Replace(pstrFileName, "?", "")
            pstrFileName = Replace(pstrFileName, """", "")
            pstrFileName = Replace(pstrFileName, "<", "")
            pstrFileName = Replace(pstrFileName, ">", "")
            pstrFileName = Replace(pstrFileName, "|", "")
            ' The URL is read as text from the address bar's edit control.
            intEditHdl = GetEditHdl(intHdl)
            strEdit = GetWindowText(intEditHdl)
            pstrUrl = strEdit
            ' ShowDialog takes precedence: if both settings are "1", the dialog is shown and no
            ' dated folder is used.
            If GetRegistry("ShowDialog") = "1" Then
                EternalWeb(strEdit, pstrFileName, True, False)
            ElseIf GetRegistry("CreateFolder") = "1" Then
                EternalWeb(strEdit, pstrFileName, False, True)
            Else
                EternalWeb(strEdit, pstrFileName, False, False)
            End If
        Else
            frm = New frmMain
            frm.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Builds the target path in one of three ways (dialog, dated subfolder, SaveFolder directly)
    ''' and saves the page there with CDO. Nothing is saved when the path stays empty.
    ''' </summary>
    Public Function EternalWeb(ByVal strUrl As String, ByVal strFileName As String, ByVal blnShowDialog As Boolean, ByVal blnCreateFolder As Boolean) As Boolean
        Dim strTitle As String
        Dim strPath As String
        Try
            Dim strSaveFolder As String
            Dim mhtml As CDO.Message
            Dim fsaveFile As SaveFileDialog
            strPath = ""
            ' For example, a title of "News" gives "News.mht".
            strTitle = (strFileName & ".mht")

            If blnShowDialog = True Then
                fsaveFile = New SaveFileDialog
                With fsaveFile
                    '新しいファイル名オプション（ファイル名）
                    .FileName = strTitle
                    .Filter = "Web アーカイブ、単一のファイル (*.mht;*.mhtml)|*.mht;*.mhtml|メール (*.eml)|*.eml|テキスト ファイル (*.txt)|*.txt"
                    .FilterIndex = 0
                    .Title = pstrTitle
                    '履歴を残す
                    .RestoreDirectory = True
                    '同じ名前のファイルがあれば上書き（初期設定あり）
                    .OverwritePrompt = True
                    'ファイル存在チェック（初期設定あり）
                    .CheckPathExists = True
                    ' The dialog result isn't checked. On cancel, FileName keeps the bare
                    ' suggested name, so strPath stays empty and the save is skipped. On OK it
                    ' holds a full path, whose folder becomes the new default SaveFolder.
                    fsaveFile.ShowDialog()

                    If Not .FileName = strTitle Then
                        strPath = .FileName
                        SetRegistry("SaveFolder", Path.GetDirectoryName(strPath))
                    End If
                End With
            Else
                If blnCreateFolder = True Then
                    ' Today's date in yyyy-MM-dd form names the subfolder. It is created once and
                    ' reused by later saves on the same day.
                    strSaveFolder = (GetRegistry("SaveFolder") & "\" & Format(Now, "yyyy-MM-dd"))
                    If Not Directory.Exists(strSaveFolder) Then
                        MkDir(strSaveFolder)
                    End If
                    strPath = strSaveFolder & "\" & strTitle
                Else
                    ' The file goes straight into SaveFolder, and a file with the same name is
                    ' overwritten by the save below.
                    strPath = GetRegistry("SaveFolder") & "\" & strTitle
                End If
            End If

            If strPath <> "" Then
                ''アーカイブ取得
                mhtml = New CDO.Message

                ' CreateMHTMLBody downloads the page and its resources into the message. From and
                ' Subject carry the URL and title into the saved headers. GetStream serializes the
                ' whole message, and adSaveCreateOverWrite replaces any existing file.
                With mhtml
                    'CreateMHTMLBodyメソッドでインターネットからコンテンツを取得します
                    .CreateMHTMLBody(strUrl)
                    '送信元メールアドレス（情報として使われます）
                    .From = pstrUrl
                    '件名（情報として使われます）
                    .Subject = pstrFileName
                    'ファイル保存
                    .GetStream().SaveToFile(strPath, SaveOptionsEnum.adSaveCreateOverWrite)
                End With
            End If
        Catch ex As Exception
            ' Err.Number holds the code of the failed COM call. For the two listed codes, the code
            ' warns that images may be missing, downloads only the HTML to Temp.htm in the
            ' application folder, and recurses with a file URL. Any other code, or a failure in
            ' this fallback, shows the cannot-save message.
            Select Case Err.Number
                Case -2147221163, 429
                    MsgBox("このページは画像が保存できない可能性があります", MsgBoxStyle.Exclamation, pstrTitle)
                    Try
                        Dim wc As New System.Net.WebClient()
                        'WebからHTMLのみを取得する
                        wc.DownloadFile(strUrl, System.Windows.Forms.Application.StartupPath + "\Temp.htm")
                        ' The retry passes False for the dialog, so the file goes to the
                        ' SaveFolder path even if the first attempt used a path picked in the
                        ' dialog. pstrUrl is unchanged, so From still shows the original address.
                        EternalWeb("file://" + System.Windows.Forms.Application.StartupPath + "\Temp.htm", strFileName, False, blnCreateFolder)
                    Catch
                        MsgBox("このページは保存できません", MsgBoxStyle.Critical, pstrTitle)
                    End Try
                Case Else
                    MsgBox("このページは保存できません", MsgBoxStyle.Critical, pstrTitle)
            End Select
        End Try
    End Function

#End Region

#Region "InsertUrl"
    ''' <summary>
    ''' The per-letter alternation matches an opening body tag in any letter case. Each match is
    ''' replaced by the evaluator's output, which keeps the tag and appends a link to the page.
    ''' </summary>
    Private Function InsertUrl(ByVal strText As String) As String
        '基本的には、マッチしたものを RegexMatchEvaluator_URL が置換する
        Return System.Text.RegularExpressions.Regex.Replace(strText, "<(b|B)(o|O)(d|D)(y|Y)[^>]*>", New System.Text.RegularExpressions.MatchEvaluator(AddressOf RegexMatchEvaluator_URL))
    End Function

    Private Function RegexMatchEvaluator_URL(ByVal objMatch As Match) As String
        Dim txt As String = objMatch.Value

        ' When the title differs from the URL, the link text shows both, e.g. title "News" gives
        ' "News(" + URL + ")". Otherwise only the title is shown.
        If pstrUrl <> pstrFileName Then
            RegexMatchEvaluator_URL = txt + "<a href=""" + pstrUrl + """>" + pstrFileName + "(" + pstrUrl + ")</a>"
        Else
            RegexMatchEvaluator_URL = txt + "<a href=""" + pstrUrl + """>" + pstrFileName + "</a>"
        End If
    End Function

#End Region

#Region "InsertBase"
    ''' <summary>
    ''' Inserts a base element before each closing head tag, in any case, so relative links resolve
    ''' against pstrUrl.
    ''' </summary>
    Private Function InsertBase(ByVal strText As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(strText, "</(h|H)(e|E)(a|A)(d|D)[^>]*>", New System.Text.RegularExpressions.MatchEvaluator(AddressOf RegexMatchEvaluator_BASE))
    End Function

    Private Function RegexMatchEvaluator_BASE(ByVal objMatch As Match) As String
        Dim txt As String = objMatch.Value
        RegexMatchEvaluator_BASE = "<base href=" + pstrUrl + ">" + txt
    End Function
#End Region

#Region "API取得"
    ''' <summary>
    ''' WM_GETTEXT copies up to 1024 characters plus a terminating NUL into the space buffer, and
    ''' the result is cut at the first Chr(0). It serves both the top-level window title and the
    ''' address bar's Edit control.
    ''' </summary>
    Public Function GetWindowText(ByVal intEditHdl As Integer) As String
        '定数宣言
        Const WM_GETTEXT As Integer = &HD
        Dim strWindowText As String
        Dim intRet As Integer
        'テキストを取得する変数に空白を設定
        strWindowText = Space(1024)
        'エディットの文字数を取得
        intRet = SendMessage(intEditHdl, WM_GETTEXT, Len(strWindowText), strWindowText)
        '文字列の先頭から-1した位置までを取得
        GetWindowText = Left(strWindowText, InStr(strWindowText, Chr(0)) - 1)
    End Function

    ''' <summary>
    ''' Descends from the browser frame to the address Edit control. For version 7: Address Band
    ''' Root, ComboBoxEx32, ComboBox, Edit. Above 7: Address Band Root, Edit. Otherwise, including 0
    ''' when the version can't be read: ComboBoxEx32, ComboBox, Edit. A missing level yields 0,
    ''' which carries into the next search.
    ''' </summary>
    Public Function GetEditHdl(ByVal intIEHdl As Integer) As Integer
        Dim intHdl As Integer           ' ウィンドウハンドル
        Dim strAddressBand As String    ' アドレスバー
        Dim strWorkerW As String
        Dim strReBarWindow32 As String
        Dim strComboBox As String
        Dim strComboBoxEx32 As String
        Dim strEdit As String


        strWorkerW = "WorkerW"
        intHdl = FindWindowEx(intIEHdl, 0&, strWorkerW, vbNullString)
        strReBarWindow32 = "ReBarWindow32"
        intHdl = FindWindowEx(intHdl, 0&, strReBarWindow32, vbNullString)
        ' Each call to GetIEVersion reads the registry again.
        If GetIEVersion() = 7 Then
            '------------
            ' IE7対応
            '------------
            ' アドレスバー "Address Band Root"
            strAddressBand = "Address Band Root"
            intHdl = FindWindowEx(intHdl, 0&, strAddressBand, vbNullString)
            ' ComboBoxEx32
            strComboBoxEx32 = "ComboBoxEx32"
            intHdl = FindWindowEx(intHdl, 0&, strComboBoxEx32, vbNullString)
            ' ComboBox
            strComboBox = "ComboBox"
            intHdl = FindWindowEx(intHdl, 0&, strComboBox, vbNullString)
        Else
            '------------
            ' IE6対応
            '------------
            ' アドレスバー"ComboBoxEx32"
            If GetIEVersion() > 7 Then
                ' IE8対応
                strAddressBand = "Address Band Root"
                intHdl = FindWindowEx(intHdl, 0&, strAddressBand, vbNullString)
            Else
                strComboBoxEx32 = "ComboBoxEx32"
                intHdl = FindWindowEx(intHdl, 0&, strComboBoxEx32, vbNullString)
                ' ComboBox
                strComboBox = "ComboBox"
                intHdl = FindWindowEx(intHdl, 0&, strComboBox, vbNullString)
            End If
        End If
        strEdit = "Edit"
        intHdl = FindWindowEx(intHdl, 0&, strEdit, vbNullString)
        GetEditHdl = intHdl

    End Function
#End Region

#Region "IEバージョン取得"
    ''' <summary>
    ''' Returns the major number of the registry Version value, e.g. "7.0.1" splits on "." to "7",
    ''' which gives 7. A missing key or value raises an exception, and the result is then 0.
    ''' </summary>
    Public Function GetIEVersion() As Integer
        '-------------------------------------------------------
        ' IEのバージョンを取得する
        '-------------------------------------------------------
        Try
            Dim reg As Microsoft.Win32.RegistryKey
            ' レジストリ取得
            reg = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer")
            ' IEのバージョン
            GetIEVersion = Split(reg.GetValue("Version"), ".")(0)
            reg.Close()
        Catch e As Exception
            GetIEVersion = 0
        End Try
    End Function
#End Region

#Region "レジストリ"

    ''' <summary>
    ''' CreateSubKey opens pstrRegPath under the current user, or creates it if missing, and the
    ''' value is stored as a string.
    ''' </summary>
    Public Sub SetRegistry(ByVal strKey As String, ByVal strValue As String)
        '-------------------------------------------------------
        ' レジストリへ書き込み
        '-------------------------------------------------------
        Dim reg As Microsoft.Win32.RegistryKey
        reg = Registry.CurrentUser.CreateSubKey(pstrRegPath)
        reg.SetValue(strKey, strValue)
        reg.Close()
    End Sub
    ''' <summary>
    ''' Uses CreateSubKey too, so the key exists after the first read. A missing value returns
    ''' Nothing, which callers compare with "".
    ''' </summary>
    Public Function GetRegistry(ByVal strKey As String) As String
        '-------------------------------------------------------
        ' レジストリから読み込み
        '-------------------------------------------------------
        Dim reg As Microsoft.Win32.RegistryKey
        reg = Registry.CurrentUser.CreateSubKey(pstrRegPath)
        GetRegistry = reg.GetValue(strKey)
        reg.Close()
    End Function
#End Region

#Region "Updater"
    ' XMLパス
    Public pstrXmlPath As String = "http://downloads.example/EternalWeb/Dataset.xml"
    ' Updater URL
    Public pstrUpdaterUrl As String = "http://downloads.example/EternalWeb/Updater.exe"
    ' Updater Path
    Public pstrUpdaterPath As String = Application.StartupPath & "\" & "Updater.exe"
    ' App Path
    Public pstrAppPath As String = Application.ExecutablePath
    ' App URL
    Public pstrAppUrl As String = "http://downloads.example/EternalWeb/eternalweb.exe"

    ''' <summary>
    ''' Checks online at most once per calendar day. VersionCheckDate holds yyyyMMdd as an 8-digit
    ''' number, so a later day compares greater. When today's check is already done, the function
    ''' falls through and returns False, the Boolean default.
    ''' </summary>
    Private Function CheckVersion(ByVal strXmlPath As String, ByVal strUpdaterUrl As String, ByVal strUpdaterPath As String, ByVal strAppPath As String, ByVal strAppUrl As String) As Boolean
        Dim strCurrentVer As String
        Dim strNewVer As String
        Dim dsVersionData As DataSet
        Dim objXmlReader As XmlTextReader = Nothing
        Dim exeProcess As System.Diagnostics.Process
        Dim wc As WebClient
        Dim verNew As Version = Nothing

        ' The first run stamps today's date, so the comparison below is false and the first online
        ' check happens on a later day.
        If GetRegistry("VersionCheckDate") = "" Then
            SetRegistry("VersionCheckDate", Now.ToString("yyyyMMdd"))
        End If

        If CInt(GetRegistry("VersionCheckDate")) < CDbl(Now.ToString("yyyyMMdd")) Then
            ' The date is stored before the check, so a failed check isn't repeated the same day.
            SetRegistry("VersionCheckDate", Now.ToString("yyyyMMdd"))

            ' 現在のバージョンを取得
            strCurrentVer = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build

            ' The first row of the first table in the remote XML supplies Version. Any failure
            ' sets "0".
            Try
                ' 最新のバージョンを取得
                dsVersionData = New DataSet
                objXmlReader = New XmlTextReader(strXmlPath)
                dsVersionData.ReadXml(objXmlReader)
                strNewVer = dsVersionData.Tables(0).Rows(0).Item("Version")
            Catch
                strNewVer = "0"
            Finally
                If Not objXmlReader Is Nothing Then objXmlReader.Close()
            End Try

            ' バージョンの比較をする
            If Version.TryParse(strNewVer, verNew) AndAlso verNew > New Version(strCurrentVer) Then
                ' Downloads the updater over any existing copy and starts it with a fixed first
                ' argument, the quoted app path and the app URL. True tells Main to exit; a
                ' download or start failure returns False, and normal startup continues.
                Try
                    ' Updaterの更新
                    wc = New WebClient
                    wc.DownloadFile(strUpdaterUrl, strUpdaterPath)

                    ' Updaterの起動
                    exeProcess = New System.Diagnostics.Process
                    exeProcess.StartInfo.FileName = strUpdaterPath
                    exeProcess.StartInfo.Arguments = "WIN1Applications" & " " & """" & strAppPath & """" & " " & strAppUrl
                    exeProcess.Start()

                    Return True
                Catch
                    Return False
                End Try
            Else
                Return False
            End If
        End If
    End Function
#End Region

    ''' <summary>
    ''' Saves a fixed web page to a fixed file path through the same CDO steps as EternalWeb, then
    ''' calls Application.Exit.
    ''' </summary>
    Public Sub test()
        Dim mhtml As New CDO.Message

        With mhtml
            'CreateMHTMLBodyメソッドでインターネットからコンテンツを取得します
            .CreateMHTMLBody("http://www.atmarkit.co.jp/fdotnet/tools/vssetup/vssetup_03.html")
            '送信元メールアドレス（情報として使われます）
            .From = pstrUrl
            '件名（情報として使われます）
            .Subject = pstrFileName
            'ファイル保存
            .GetStream().SaveToFile("c:\test.mht", SaveOptionsEnum.adSaveCreateOverWrite)
        End With
        Application.Exit()
    End Sub
End Module
