Imports System.IO
Imports System.Net
Imports Xunit

Public Class FunsTests
    <Fact>
    Public Sub Md5KeepsSixteenUpperHexDigitsOfTheHash()
        Dim hash = Get_MD5("braledex")
        Assert.Matches("^[0-9A-F]{16}$", hash)
        Assert.Equal(hash, Get_MD5("braledex"))
        Assert.NotEqual(hash, Get_MD5("braledey"))
    End Sub

    <Fact>
    Public Sub TimeStampHasFourteenDigitsAndEighteenWithMilliseconds()
        Dim stamp = GetYYYYMMDDHHmmss()
        Assert.Matches("^\d{14}$", stamp)
        Assert.StartsWith(Date.Now.ToString("yyyyMMdd"), stamp)
        Assert.Matches("^\d{18}$", GetYYYYMMDDHHmmss(True))
    End Sub

    <Fact>
    Public Sub RegistrySettingsRoundTripAndMissingValueGivesDefault()
        Dim app = "braledexTest" & Guid.NewGuid.ToString("N")
        SaveReg_Current_User(app, "color", "blue")
        Assert.Equal("blue", GetReg_Current_User(app, "color", "none"))
        Assert.Equal("none", GetReg_Current_User(app, "size", "none"))
        SaveSettingC(app, "size", "large")
        Assert.Equal("large", GetSettingC(app, "size", "none"))
    End Sub

    <Fact>
    Public Sub OsNameOfAnUnknownSystemIsWin7()
        Assert.DoesNotContain("windows", My.Computer.Info.OSFullName.ToLower)
        Assert.Equal(ModuFuns.WinOS.Win7, ModuFuns.getOsName())
    End Sub

    <Fact>
    Public Sub ExistUrlIsTrueForOkAndFalseForNotFound()
        Dim port = New Random().Next(20000, 40000)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim server = Threading.Tasks.Task.Run(
            Sub()
                For i = 1 To 4
                    Dim ctx = listener.GetContext()
                    ctx.Response.StatusCode = If(ctx.Request.Url.AbsolutePath = "/page", 200, 404)
                    ctx.Response.Close()
                Next
            End Sub)
        Try
            For i = 1 To 3 ' more than the two connections allowed to one host
                Assert.True(ExistUrl("http://127.0.0.1:" & port & "/page"))
            Next
            Assert.False(ExistUrl("http://127.0.0.1:" & port & "/missing"))
        Finally
            server.Wait(5000)
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Image2BufReturnsGifBytes()
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".png")
        Using bmp As New Drawing.Bitmap(8, 6)
            bmp.SetPixel(1, 1, Drawing.Color.Red)
            bmp.Save(file, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim buf = Image2Buf(file)
        Assert.Equal("GIF8", Text.Encoding.ASCII.GetString(buf, 0, 4))
        Using gif As New Drawing.Bitmap(New MemoryStream(buf))
            Assert.Equal(New Drawing.Size(8, 6), gif.Size)
        End Using
    End Sub

    <Fact>
    Public Sub ScreenSnapshotHasTheScreenSize()
        Using snap = GetScreenSnapshot()
            Assert.Equal(Windows.Forms.Screen.PrimaryScreen.Bounds.Size, snap.Size)
        End Using
    End Sub

    <Fact>
    Public Sub OpenExeStartsTheProgram()
        Dim dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Dim script = Path.Combine(dir, "prog.sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ran > '" & dir & "/ran'" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        OpenExe(script)
        Assert.True(WaitForFile(Path.Combine(dir, "ran")))
    End Sub

    <Fact>
    Public Sub OpenUrlHandsTheUrlToIexplore()
        Dim log = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".log")
        Environment.SetEnvironmentVariable("IEXPLORE_LOG", log)
        OpenUrl("http://example.invalid/page?a=1")
        Assert.True(WaitForFile(log))
        Assert.Equal("http://example.invalid/page?a=1", File.ReadAllText(log).Trim)
    End Sub

    <Fact>
    Public Sub PointStringsAndDistance()
        Dim p = Str2Pnt("12.6,-3.4")
        Assert.Equal(New Windows.Point(13, -3), p)
        Assert.Equal(5.0, Dist2Point(New Windows.Point(1, 1), New Windows.Point(4, 5)))
    End Sub

    <Fact>
    Public Sub EmbeddedCursorLoads()
        Dim cur As Windows.Forms.Cursor = getEmbeddedCursor("braledex", "blank.cur")
        Assert.NotNull(cur)
        Assert.Equal(New Drawing.Size(32, 32), cur.Size)
    End Sub

    <Fact>
    Public Sub RegistrationCheckRefusesMissingAndWrongCodes()
        Dim app = "braledexReg" & Guid.NewGuid.ToString("N")
        Assert.Equal("", get輚(app))
        SaveReg_Current_User(app, "regcode", "0123456789ABCDEF")
        Assert.Equal("", get輚(app))
    End Sub

    Private Function WaitForFile(file As String) As Boolean
        For i = 1 To 100
            If IO.File.Exists(file) AndAlso New FileInfo(file).Length > 0 Then Return True
            Threading.Thread.Sleep(50)
        Next
        Return False
    End Function
End Class
