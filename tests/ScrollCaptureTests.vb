' ScrollCapture run end to end on the stand-in SAP GUI of stubs/, through screen files that the
' tests write. SAPGUI_SCREEN is set by each test, so the tests are kept in one class, which xunit
' runs one at a time.
Public Class ScrollCaptureTests

    <Fact>
    Public Sub SapGuiNotRunning()
        Environment.SetEnvironmentVariable("SAPGUI_SCREEN", Nothing)
        Dim control As New SAPGUIControl.SAPGUIControl()
        Assert.False(control.ScrollCapture("wnd[0]/usr/tblORDERS", IO.Path.GetTempPath(), "t"))
        Assert.Equal("Cannot create ActiveX component.", control.ErrMessage)
    End Sub

End Class
