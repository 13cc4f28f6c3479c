<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests share the redirected registry and Main's shared fields, which is why parallel runs are
''' turned off; each test gets its own instance, whose constructor resets the settings and whose
''' Dispose deletes its folder.
''' </summary>
Public Class MainTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh random temp folder per test serves as save folder, updater location and local web
    ''' site.
    ''' </summary>
    Private ReadOnly strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Uses the same yyyyMMdd form as the stored VersionCheckDate, so tests can compare it with the
    ''' stored value.
    ''' </summary>
    Private ReadOnly strToday As String = Now.ToString("yyyyMMdd")

    Shared Sub New()
        'マシンのレジストリには触れない
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        'HKCU は Mono では ~/.mono/registry にある。その場所を一時フォルダに向ける
        Type.GetType("Microsoft.Win32.KeyHandler").GetField("user_store", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
    End Sub

    Public Sub New()
        Directory.CreateDirectory(strDir)
        ' Environment variables are process-wide, so the window list set by the Internet Explorer
        ' theory is cleared here and cannot reach a later test.
        Environment.SetEnvironmentVariable("USER32_WINDOWS", Nothing)
        Main.pstrUpdaterPath = Path.Combine(strDir, "Updater.exe")
        ' Tests that need the version check call SetVersionOnSite, which moves this date back a
        ' day; the others keep today.
        SetRegistry("VersionCheckDate", strToday)
        SetRegistry("SaveFolder", strDir)
        SetRegistry("ShowDialog", "0")
        SetRegistry("CreateFolder", "0")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strDir, True)
    End Sub

    ' 画像と取得できない画像を含むページを作り、その URL を返す
    Private Function MakePage() As String
        Directory.CreateDirectory(Path.Combine(strDir, "site"))
        ' These 10 bytes become the 16 base64 characters "R0lGODlhAQABAA==" that the page test
        ' looks for: three full 3-byte groups give 12 characters, and the last single byte gives
        ' four more with "==" padding.
        File.WriteAllBytes(Path.Combine(strDir, "site", "red.gif"), {71, 73, 70, 56, 57, 97, 1, 0, 1, 0})
        ' One image exists and missing.png does not, so both the embedded and the skipped case are
        ' covered.
        File.WriteAllText(Path.Combine(strDir, "site", "index.html"), "<html><body><h1>Hello page</h1><img src=""red.gif""><img src=""missing.png""></body></html>")
        ' A file URI lets WebClient read from disk with no server.
        Return New Uri(Path.Combine(strDir, "site", "index.html")).AbsoluteUri
    End Function

    ' Main を起動し、開いたウインドウを閉じる。frmMain が開いたかを返す
    Private Function RunMain() As Boolean
        Dim blnShown As Boolean = False
        Using tmr As New Timer With {.Interval = 100}
            AddHandler tmr.Tick, Sub()
                                     ' The list is copied first because closing a form changes
                                     ' Application.OpenForms during the loop.
                                     For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                         blnShown = blnShown Or TypeOf frm Is frmMain
                                         frm.Close()
                                     Next
                                 End Sub
            ' The WinForms timer ticks on the UI thread every 100 ms while Main runs, closing
            ' every open window and noting whether one was frmMain.
            tmr.Start()
            Main.Main(New String() {})
        End Using
        Return blnShown
    End Function

    ' CheckVersion の取得先を一時フォルダに向け、前日に確認済みとする
    Private Sub SetVersionOnSite(ByVal strVersion As String)
        File.WriteAllText(Path.Combine(strDir, "Dataset.xml"), "<NewDataSet><Table><Version>" & strVersion & "</Version></Table></NewDataSet>")
        Main.pstrXmlPath = New Uri(Path.Combine(strDir, "Dataset.xml")).AbsoluteUri
        ' Points at the Updater.exe beside the test assembly.
        Main.pstrUpdaterUrl = New Uri(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Updater.exe")).AbsoluteUri
        SetRegistry("VersionCheckDate", Now.AddDays(-1).ToString("yyyyMMdd"))
    End Sub

    <Fact>
    Public Sub FrmMain_OkWritesTheSettings_CancelWritesNothing()
        ' With CreateFolder "1" and ShowDialog "0", the load check covers both a checked and an
        ' unchecked box.
        SetRegistry("CreateFolder", "1")
        Using frm As New frmMain
            frm.Show()
            Assert.Equal(strDir, frm.txtSaveFolder.Text)
            Assert.False(frm.chkShowDialog.Checked)
            Assert.True(frm.chkCreateFolder.Checked)
            frm.txtSaveFolder.Text = "/new"
            frm.chkShowDialog.Checked = True
            frm.chkCreateFolder.Checked = False
            frm.btnOK.PerformClick()
        End Using
        Using frm As New frmMain
            frm.Show()
            frm.txtSaveFolder.Text = "/other"
            frm.chkShowDialog.Checked = False
            frm.btnCancel.PerformClick()
        End Using
        ' Only the first form's values are stored, which shows that Cancel wrote nothing.
        Assert.Equal({"/new", "1", "0"}, {GetRegistry("SaveFolder"), GetRegistry("ShowDialog"), GetRegistry("CreateFolder")})
        '設定はユーザーごと (HKLM は管理者でないと書けない)
        Assert.Null(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(pstrRegPath))
    End Sub

    <Fact>
    Public Sub EternalWeb_SavesPageWithItsImages_IntoTheDatedFolderWhenAsked()
        Dim strUrl As String = MakePage()
        Main.EternalWeb(strUrl, "title", False, False)
        Dim strMht As String = File.ReadAllText(Path.Combine(strDir, "title.mht"))
        Assert.Contains("Hello page", strMht)
        ' The Content-Location line, a blank line and then the base64 data must appear in that
        ' order for red.gif.
        Assert.Contains("Content-Location: " & New Uri(New Uri(strUrl), "red.gif").AbsoluteUri & vbCrLf & vbCrLf & "R0lGODlhAQABAA==", strMht)
        ' missing.png fails to download, so no part ends its Content-Location line with it.
        Assert.DoesNotContain("missing.png" & vbCrLf, strMht)

        ' With the last argument True, the file lands in a subfolder named for today in yyyy-MM-dd
        ' form, unlike the yyyyMMdd date setting.
        Main.EternalWeb(strUrl, "title", False, True)
        Assert.True(File.Exists(Path.Combine(strDir, Now.ToString("yyyy-MM-dd"), "title.mht")))
    End Sub

    <Theory>
    <InlineData("6.0", "ComboBoxEx32|ComboBox")>
    <InlineData("7.0", "Address Band Root|ComboBoxEx32|ComboBox")>
    <InlineData("8.0", "Address Band Root")>
    <InlineData("9.0", "Address Band Root")>
    Public Sub Main_SavesThePageOfInternetExplorerInFront(ByVal strVersion As String, ByVal strBands As String)
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Internet Explorer").SetValue("Version", strVersion)
        ' Each line holds a handle, parent handle, class and title, separated by tabs; this title
        ' is saved as "Example 1.mht", with the angle brackets and the " - Microsoft Internet
        ' Explorer" suffix gone.
        Dim lstWindows As New List(Of String) From {"1" & vbTab & "0" & vbTab & "IEFrame" & vbTab & "Example <1> - Microsoft Internet Explorer"}
        Dim intHdl As Integer = 1
        ' Each class becomes the child of the one before; for "8.0" that is WorkerW 2,
        ' ReBarWindow32 3, Address Band Root 4 and Edit 5.
        For Each strClass As String In ("WorkerW|ReBarWindow32|" & strBands & "|Edit").Split("|"c)
            intHdl += 1
            lstWindows.Add(intHdl & vbTab & (intHdl - 1) & vbTab & strClass & vbTab)
        Next
        ' The last window, Edit, gets the page URL as its text.
        lstWindows(lstWindows.Count - 1) &= MakePage()
        File.WriteAllLines(Path.Combine(strDir, "windows.txt"), lstWindows)
        Environment.SetEnvironmentVariable("USER32_WINDOWS", Path.Combine(strDir, "windows.txt"))

        ' Saving a page opens no frmMain.
        Assert.False(RunMain())
        Assert.Contains("Hello page", File.ReadAllText(Path.Combine(strDir, "Example 1.mht")))
    End Sub

    <Fact>
    Public Sub Main_WithTheSameVersionOnTheSite_RemovesTheUpdaterAndOpensFrmMain()
        Dim verApp As Version = GetType(frmMain).Assembly.GetName().Version
        SetVersionOnSite(verApp.Major & "." & verApp.Minor & "." & verApp.Build)
        ' An empty file stands in for a leftover updater, so the test can see it removed.
        File.WriteAllText(Main.pstrUpdaterPath, "")

        Assert.True(RunMain())
        Assert.Equal(strToday, GetRegistry("VersionCheckDate"))
        Assert.False(File.Exists(Main.pstrUpdaterPath))
    End Sub

    <Fact>
    Public Sub Main_WithANewerVersionOnTheSite_StartsTheUpdaterAndEnds()
        SetVersionOnSite("9.9.9")
        Main.pstrAppPath = Path.Combine(strDir, "app.exe")
        ' The "old" and "new" contents let the test see when the updater has replaced the program.
        File.WriteAllText(Main.pstrAppPath, "old")
        File.WriteAllText(Path.Combine(strDir, "new.exe"), "new")
        Main.pstrAppUrl = New Uri(Path.Combine(strDir, "new.exe")).AbsoluteUri

        Assert.False(RunMain())
        Assert.Equal(strToday, GetRegistry("VersionCheckDate"))
        ' The updater runs as its own process, so the file is polled every 200 ms for up to 30
        ' seconds.
        Dim datLimit As Date = Now.AddSeconds(30)
        Do Until File.ReadAllText(Main.pstrAppPath) = "new" OrElse Now > datLimit
            Threading.Thread.Sleep(200)
        Loop
        Assert.Equal("new", File.ReadAllText(Main.pstrAppPath))
    End Sub
End Class
