' ScrollCapture run end to end on the stand-in SAP GUI of stubs/, through screen files that the
' tests write. SAPGUI_SCREEN is set by each test, so the tests are kept in one class, which xunit
' runs one at a time.
Public Class ScrollCaptureTests
    Implements IDisposable

    Private Const Table As String = "table wnd[0]/usr/tblT 100 3" & vbLf & "FIX:10* A:30 B:30 C:30 D:30"
    Private Const Grid As String = "grid wnd[0]/usr/cntlG/shellcont/shell 40 4 1" & vbLf & "K:10 A:10 B:10 C:10 D:10 E:10"
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>Opens a screen of the given control with seven data rows.</summary>
    Private Sub OpenScreen(Control As String)
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "screen.txt"), Control & vbLf & String.Join(vbLf, Enumerable.Range(1, 7).Select(Function(i) i & "|a|b|c|d|e")) & vbLf)
        Environment.SetEnvironmentVariable("SAPGUI_SCREEN", IO.Path.Combine(folder, "screen.txt"))
    End Sub

    Private Sub AssertPngsSaved(Names As String)
        For Each name In Names.Split("\"c)
            Assert.Equal(New Byte() {137, 80, 78, 71}, IO.File.ReadAllBytes(IO.Path.Combine(folder, "out", name)).Take(4))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub TablePagesAcrossAndDown()
        ' Rows in pages of 3 from 0 to Maximum 6; 13 + 10 + 30 + 30 + 30 passes 100 at column C.
        OpenScreen(Table)
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.True(control.ScrollCapture("wnd[0]/usr/tblT", IO.Path.Combine(folder, "out"), "t"))
        Assert.Equal("t_V001H001.png\t_V001H002.png\t_V002H001.png\t_V002H002.png\t_V003H001.png\t_V003H002.png", control.ImageFileName)
        AssertPngsSaved(control.ImageFileName)

        ' B alone passes 100 (13 + 10 + 90), so it is a page of its own and C the next one.
        OpenScreen("table wnd[0]/usr/tblW 100 7" & vbLf & "FIX:10* A:30 B:90 C:30")
        Dim capture = Threading.Tasks.Task.Run(Function() control.ScrollCapture("wnd[0]/usr/tblW", IO.Path.Combine(folder, "out"), "w"))
        Assert.True(capture.Wait(10000) AndAlso capture.Result)
        Assert.Equal("w_V001H001.png\w_V001H002.png\w_V001H003.png", control.ImageFileName)
    End Sub

    <Fact>
    Public Sub GridPagesAcrossAndDown()
        ' Three columns beside the frozen one: pages start at A and, seen from E, at C; rows at 0, 3 and 6.
        OpenScreen(Grid)
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.True(control.ScrollCapture("/app/con[0]/ses[0]/wnd[0]/usr/cntlG/shellcont/shell", IO.Path.Combine(folder, "out"), "g"))
        Assert.Equal("g_V001H001.png\g_V001H002.png\g_V002H001.png\g_V002H002.png\g_V003H001.png\g_V003H002.png", control.ImageFileName)
        AssertPngsSaved(control.ImageFileName)
    End Sub

    <Fact>
    Public Sub SapGuiNotRunning()
        Environment.SetEnvironmentVariable("SAPGUI_SCREEN", Nothing)
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.False(control.ScrollCapture("wnd[0]/usr/tblT", folder, "t"))
        Assert.Equal("Cannot create ActiveX component.", control.ErrMessage)
    End Sub

    <Fact>
    Public Sub ControlNeitherTableNorGrid()
        OpenScreen("field wnd[0]/usr/txtNAME")
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.False(control.ScrollCapture("wnd[0]/usr/txtNAME", folder, "t"))
        Assert.Equal("The setting ID is neither for Table nor for Grid", control.ErrMessage)
    End Sub

    <Fact>
    Public Sub InvalidFileOrFolderName()
        OpenScreen(Table)
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.False(control.ScrollCapture("wnd[0]/usr/tblT", folder, "a/b"))
        Assert.Equal("ファイル名に使用できない文字が使われています。", control.ErrMessage)
        Assert.False(control.ScrollCapture("wnd[0]/usr/tblT", folder & ChrW(0), "t"))
        Assert.Equal("フォルダ名に使用できない文字が使われています。", control.ErrMessage)
    End Sub

    <Fact>
    Public Sub PageThatCannotBeSaved()
        OpenScreen(Table)
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "out", "t_V001H002.png"))
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.False(control.ScrollCapture("wnd[0]/usr/tblT", IO.Path.Combine(folder, "out"), "t"))
        Assert.NotEmpty(control.ErrMessage)
        Assert.Equal("t_V001H001.png", control.ImageFileName)
    End Sub

End Class
