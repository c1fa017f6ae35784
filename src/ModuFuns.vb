' Gathers standalone helpers for the program: INI and registry setting storage, screen capture,
' conversion between GDI+ Bitmaps and WPF BitmapImages, a shortened MD5 digest, ink stroke and
' point text serialisation, colour parsing, process launching, URL probing and timestamp building.
' The functions share no state, and each works only on its arguments or on the machine (screen,
' registry, files, network). The settings wrappers forward to the registry pair, which keeps every
' value under one fixed per-user key with a subkey per application name. Text produced by
' stroke2pointStr is the format that pointStr2stroke and Str2Point parse back.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Public Module ModuFuns
#Region "windows api"
    Public Function GetUini(ByVal SectionName As String, ByVal KeyName As String, ByVal DefValue As String, ByVal iniFile As String) As String
        Dim strTemp As String, intLen As Long
        ' Preallocates a 255-character buffer for the API to fill, so longer values come back cut
        ' short.
        strTemp = Space(255)
        intLen = GetPrivateProfileString(SectionName, KeyName, DefValue, strTemp, Len(strTemp), iniFile)
        ' The API returns the count of characters it copied, whether from the stored value or from
        ' the default it was given, and a zero count falls back to DefValue.
        If intLen > 0 Then
            ' Cuts the buffer at the first null terminator. For example, "abc" followed by a null
            ' gives an InStr of 4, so Left keeps 3 characters.
            strTemp = Left(strTemp, InStr(1, strTemp, Chr(0), vbBinaryCompare) - 1)
        Else
            strTemp = DefValue
        End If
        Return strTemp
    End Function
    '写INI内容
    Public Function SaveUini(ByVal SectionName As String, ByVal KeyName As String, ByVal lpString As String, ByVal iniFile As String) As Boolean
        Dim bOK As Boolean
        bOK = False
        ' The API's nonzero return marks success.
        If WritePrivateProfileString(SectionName, KeyName, lpString, iniFile) Then
            bOK = True
        Else
            bOK = False
        End If
        Return bOK
    End Function
#End Region
#Region "截屏图片获取"
    Public Function GetScreenSnapshot() As System.Drawing.Bitmap
        Dim snapshot As System.Drawing.Bitmap
        Dim screenSize As System.Drawing.Rectangle
        'Get the dimensions of the current screen
        screenSize = My.Computer.Screen.Bounds
        'Create a new Bitmap object the size of the screen
        snapshot = New System.Drawing.Bitmap(screenSize.Width, screenSize.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
        'Create a Graphics object from the Bitmap
        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(snapshot)
            ' Copies from the primary screen's own origin into the bitmap's top-left corner. That
            ' origin need not be (0,0) in every monitor layout.
            g.CopyFromScreen(screenSize.X, screenSize.Y, 0, 0, screenSize.Size, System.Drawing.CopyPixelOperation.SourceCopy)
        End Using
        'Return the screen capture as a Bitmap
        Return snapshot
    End Function
#End Region
#Region "图片格式转换"
    ''' <summary>
    ''' Bitmap转换为BitmapImage
    ''' </summary>
    ''' <param name="bmp"></param>
    ''' <returns></returns>
    Public Function Bitmap2BitmapImage(ByVal bmp As System.Drawing.Bitmap, Optional ByVal ImgType As String = "jpg") As System.Windows.Media.Imaging.BitmapImage
        Dim buf As New MemoryStream
        ' Chooses the intermediate encoding. The "jepg" spelling and any unrecognised name fall
        ' back to JPEG, which drops the alpha channel.
        Select Case ImgType.ToLower
            Case "jpg", "jepg"
                bmp.Save(buf, System.Drawing.Imaging.ImageFormat.Jpeg)
            Case "bmp"
                bmp.Save(buf, System.Drawing.Imaging.ImageFormat.Bmp)
            Case "png"
                bmp.Save(buf, System.Drawing.Imaging.ImageFormat.Png)
            Case "gif"
                bmp.Save(buf, System.Drawing.Imaging.ImageFormat.Gif)
            Case Else
                bmp.Save(buf, System.Drawing.Imaging.ImageFormat.Jpeg)
        End Select
        Dim bi As New System.Windows.Media.Imaging.BitmapImage
        bi.BeginInit()
        ' The BitmapImage gets its own copy of the encoded bytes, and setting StreamSource between
        ' BeginInit and EndInit is what makes it load.
        bi.StreamSource = New MemoryStream(buf.ToArray)
        bi.EndInit()
        Return bi
    End Function
    ''' <summary>
    ''' BitmapImage转换为Bitmap
    ''' </summary>
    ''' <param name="bmpImg"></param>
    ''' <returns></returns>
    Public Function BitmapImage2Bitmap(ByVal bmpImg As System.Windows.Media.Imaging.BitmapImage, Optional ByVal ImgType As String = "jpg") As System.Drawing.Bitmap
        '   Convert a BitmapImage to Bitmap
        '   Create a new BitmapEncoder
        Dim buf As New MemoryStream
        Dim encoder As System.Windows.Media.Imaging.BitmapEncoder
        ' Chooses the WPF encoder with the same name matching and JPEG fallback as
        ' Bitmap2BitmapImage.
        Select Case ImgType.ToLower
            Case "jpg", "jepg"
                encoder = New System.Windows.Media.Imaging.JpegBitmapEncoder
            Case "bmp"
                encoder = New System.Windows.Media.Imaging.BmpBitmapEncoder
            Case "png"
                encoder = New System.Windows.Media.Imaging.PngBitmapEncoder
            Case "gif"
                encoder = New System.Windows.Media.Imaging.GifBitmapEncoder
            Case Else
                encoder = New System.Windows.Media.Imaging.JpegBitmapEncoder
        End Select
        '   Add the image to the Frames collection of the encoder
        '   Encode the data to the stream
        encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmpImg))
        ' The image is encoded as a single frame into buf and then decoded from that stream by
        ' GDI+. GDI+ needs the stream for the bitmap's lifetime, so buf stays open.
        encoder.Save(buf)
        '   Create a new Bitmap using the information in the stream and return it
        Dim bmp As New System.Drawing.Bitmap(buf)
        Return bmp
    End Function
#End Region
#Region "字符串MD5加密"
    Public Function Get_MD5(ByVal strSource As String) As String
        Dim md5Hasher As MD5 = New MD5CryptoServiceProvider
        Dim bytHash() As Byte
        bytHash = md5Hasher.ComputeHash(Encoding.Default.GetBytes(strSource))
        Dim strHash_md5 As String
        ' Hashes the default ANSI code page bytes and keeps only digest bytes 4 to 11.
        ' BitConverter renders those eight bytes as "AB-CD-..." and removing the dashes leaves 16
        ' uppercase hex characters.
        strHash_md5 = BitConverter.ToString(bytHash, 4, 8)
        strHash_md5 = strHash_md5.Replace("-", "")
        Return strHash_md5
    End Function
#End Region
#Region "注册表"
#Region "程序setting设置"
    Public Sub SaveSettingC(ByVal AppName As String, ByVal skey As String, ByVal sValue As String)
        ' Settings are stored in the per-user registry rather than in an INI file.
        SaveReg_Current_User(AppName, skey, sValue)
    End Sub
    Public Function GetSettingC(ByVal AppName As String, ByVal skey As String, ByVal DefVal As String) As String
        Return GetReg_Current_User(AppName, skey, DefVal)
    End Function
#End Region
    ''' <summary>
    ''' 写User用户
    ''' </summary>
    ''' <param name="AppName"></param>
    ''' <param name="skey"></param>
    ''' <param name="sValue"></param>
    ''' <remarks></remarks>
    Public Sub SaveReg_Current_User(ByVal AppName As String, ByVal skey As String, ByVal sValue As String)
        ' SetValue creates the key path if it is absent and stores sValue as a string value.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SOFTWARE\RALRITO\" & AppName, skey, sValue)
    End Sub
    ''' <summary>
    ''' 读取User用户
    ''' </summary>
    ''' <param name="AppName"></param>
    ''' <param name="skey"></param>
    ''' <param name="DefVal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetReg_Current_User(ByVal AppName As String, ByVal skey As String, ByVal DefVal As String) As String
        ' GetValue returns DefVal when only the value is missing but Nothing when the key itself
        ' is absent, and CStr turns that Nothing into an empty string.
        GetReg_Current_User = CStr(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SOFTWARE\RALRITO\" & AppName, skey, DefVal))
    End Function
#End Region
#Region "加载Image控件 BitmapImage TO ImageSource"
    Public Function getBitmapImage(ByVal pathFileNm$) As System.Windows.Media.Imaging.BitmapImage
        ' No existence check is made here, unlike getImgSource.
        Return New System.Windows.Media.Imaging.BitmapImage(New Uri(pathFileNm, UriKind.RelativeOrAbsolute))
    End Function
    Public Function getImgSource(ByVal pathFileNm$) As System.Windows.Media.ImageSource
        ' A file that does not exist yields Nothing instead of an image.
        If My.Computer.FileSystem.FileExists(pathFileNm) = True Then
            Dim bmpImg As New System.Windows.Media.Imaging.BitmapImage
            bmpImg.BeginInit()
            bmpImg.UriSource = New Uri(pathFileNm, UriKind.RelativeOrAbsolute)
            bmpImg.EndInit()
            Return bmpImg
        Else
            Return Nothing
        End If
    End Function
#End Region
#Region "打开可执行文件"
    Public Sub OpenExe(ByVal exeFn As String)
        Process.Start(exeFn)
    End Sub
#End Region
#Region "打开网页"
    Public Sub OpenUrl(ByVal sUrl As String)
        ' Always starts Internet Explorer with the URL as its argument rather than the default
        ' browser.
        Process.Start("IEXPLORE.EXE", sUrl)
    End Sub
#End Region
#Region "获取操作系统名称"
    Public Enum WinOS
        WinXp = 0
        Win2003 = 1
        Vista = 2
        Win2008 = 3
        Win7 = 4
        Win8 = 5
    End Enum
    Public Function getOsName() As WinOS
        Dim osName$ = My.Computer.Info.OSFullName.ToLower
        ' Order matters. For example, "microsoft windows server 2008 r2" reaches the 2008 branch,
        ' while any name matching nothing falls back to Win7.
        If osName.IndexOf("xp") >= 0 Then
            Return WinOS.WinXp
        ElseIf osName.IndexOf("windows 7") >= 0 Then
            Return WinOS.Win7
        ElseIf osName.IndexOf("windows 8") >= 0 Then
            Return WinOS.Win8
        ElseIf osName.IndexOf("2003") >= 0 Then
            Return WinOS.Win2003
        ElseIf osName.IndexOf("vista") >= 0 Then
            Return WinOS.Vista
        ElseIf osName.IndexOf("2008") >= 0 Then
            Return WinOS.Win2008
        Else
            Return WinOS.Win7
        End If
    End Function
#End Region
#Region "判断网页是否存在"
    Public Function ExistUrl(ByVal url As String) As Boolean
        Try
            Dim objWebReq As HttpWebRequest
            objWebReq = DirectCast(WebRequest.Create(url), HttpWebRequest)
            Dim objResp As HttpWebResponse
            ' GetResponse throws WebException for error status codes and network failures, and the
            ' outer handler turns that into False.
            objResp = DirectCast(objWebReq.GetResponse(), HttpWebResponse)

            Try
                ' Only a status description of OK counts as existing. Redirects are followed by
                ' default, so the final response is the one checked.
                If objResp.StatusDescription.ToUpper = "OK" Then
                    Return True
                Else
                    Return False
                End If
            Finally
                ' Closing the response releases the connection even when the check returns early.
                objResp.Close()
            End Try
        Catch ex As WebException
            Return False
        End Try
    End Function
#End Region

#Region "img_2_buf"
    Public Function Image2Buf(ByVal imgFn$) As Byte()
        Dim curMemoryS As MemoryStream = New MemoryStream
        Dim myimage As System.Drawing.Bitmap
        myimage = New System.Drawing.Bitmap(imgFn)
        ' Re-encodes any image GDI+ can read as GIF, which limits it to a 256-colour palette, and
        ' returns the encoded bytes.
        myimage.Save(curMemoryS, System.Drawing.Imaging.ImageFormat.Gif)
        myimage.Dispose()
        Return curMemoryS.ToArray()
    End Function
#End Region

#Region "获取画布颜色"
    Private Function GetPixelColor(ColorWheel As System.Windows.Controls.Image, inputPoint As System.Windows.Point) As System.Windows.Media.Color

        'Create a new Point adjusted for the system dpi settings
        'the width of the actual image devided by the width of the image control
        Dim xRatio As Double = (ColorWheel.Source.Width / ColorWheel.ActualWidth)

        'apply the ratio to the input point 
        Dim pt As System.Windows.Point = New System.Windows.Point(inputPoint.X * xRatio, inputPoint.Y * xRatio)

        'check for out of bounds
        If (pt.X < 0 OrElse pt.X >= ColorWheel.Source.Width) OrElse (pt.Y < 0 OrElse pt.Y >= ColorWheel.Source.Height) Then
            ' Points outside the source report black.
            Return System.Windows.Media.Colors.Black
        End If
        Dim bsc As System.Windows.Media.Imaging.BitmapSource = TryCast(ColorWheel.Source, System.Windows.Media.Imaging.BitmapSource)
        Dim rect As New System.Windows.Int32Rect(CInt(pt.X), CInt(pt.Y), 1, 1)
        Dim cbh As New System.Windows.Media.Imaging.CroppedBitmap(bsc, rect)
        Dim pixels As Byte() = New Byte(3) {}
        ' Crops one pixel and copies its four bytes with a 4-byte stride. Reading them as blue,
        ' green, red presumes a 32-bit BGR-ordered format, and the fourth byte is ignored.
        cbh.CopyPixels(pixels, 4, 0)

        Return System.Windows.Media.Color.FromRgb(pixels(2), pixels(1), pixels(0))

    End Function
#End Region
#Region "笔画点集合点字符串转换"
    Public Function stroke2pointStr(ByVal stk As System.Windows.Ink.Stroke) As String
        If stk Is Nothing Then Return ""
        If stk.StylusPoints.Count < 1 Then Return ""
        Dim p1 As System.Windows.Input.StylusPoint = stk.StylusPoints(0)
        ' Writes "x,y" pairs separated by single spaces, for example "10,20 15,25", and pressure
        ' is not kept.
        Dim stp$ = p1.X & "," & p1.Y
        For i% = 1 To stk.StylusPoints.Count - 1
            p1 = stk.StylusPoints(i)
            stp += " " & p1.X & "," & p1.Y
        Next
        Return stp
    End Function
    Public Function pointStr2stroke(ByVal strp As String) As System.Windows.Ink.Stroke
        If strp = "" Then Return Nothing
        ' Each space-separated piece is one "x,y" pair, which reverses stroke2pointStr.
        Dim Points As Array = strp.Split(" ")
        Dim points1 As System.Windows.Input.StylusPointCollection
        points1 = New System.Windows.Input.StylusPointCollection
        For i As Integer = 0 To Points.Length - 1
            points1.Add(Str2Point(Points(i)))
        Next
        Dim stk As System.Windows.Ink.Stroke
        stk = New System.Windows.Ink.Stroke(points1)
        Return stk
    End Function
    ''' <summary>
    ''' 点字符串转换为点值
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Public Function Str2Point(ByVal str As String) As System.Windows.Input.StylusPoint
        Dim PointIndex As Short = str.IndexOf(",")
        Dim p As System.Windows.Input.StylusPoint
        p = New System.Windows.Input.StylusPoint()

        ' Val reads the text before the first comma, and assigning it to Short rounds it. For
        ' example, "12.6,7.4" gives (13,7), and coordinates must lie within the Short range.
        Dim X As Short = Val(str.Substring(0, PointIndex))
        Dim Y As Short = Val(str.Substring(PointIndex + 1))

        p.X = X
        p.Y = Y

        Return p
    End Function
    Public Function Str2Pnt(ByVal str As String) As Windows.Point
        ' Parses in the same way as Str2Point but returns a plain Windows.Point.
        Dim PointIndex As Short = str.IndexOf(",")
        Dim p As Windows.Point
        p = New System.Windows.Point()
        Dim X As Short = Val(str.Substring(0, PointIndex))
        Dim Y As Short = Val(str.Substring(PointIndex + 1))
        p.X = X
        p.Y = Y
        Return p
    End Function
    ''' <summary>
    ''' 求两点距离
    ''' </summary>
    ''' <param name="p1"></param>
    ''' <param name="p2"></param>
    ''' <returns></returns>
    Public Function Dist2Point(ByVal p1 As Windows.Point, ByVal p2 As Windows.Point) As Double
        ' Euclidean distance. For example, (0,0) and (3,4) give 5.
        Return Math.Sqrt(Math.Pow(p1.X - p2.X, 2) + Math.Pow(p1.Y - p2.Y, 2))
    End Function
#End Region
#Region "颜色值与配色表色值转换"
    Public Function str2Color(ByVal str As String) As System.Windows.Media.Color
        ' Expects at least eight hex digits in AARRGGBB order, so "FF0080C0" gives alpha 255, red
        ' 0, green 128 and blue 192. A leading "#" is not parsed.
        Dim Alpha As Short = Convert.ToInt16(str.Substring(0, 2), 16)
        Dim Red As Short = Convert.ToInt16(str.Substring(2, 2), 16)
        Dim Green As Short = Convert.ToInt16(str.Substring(4, 2), 16)
        Dim Blue As Short = Convert.ToInt16(str.Substring(6, 2), 16)
        Return System.Windows.Media.Color.FromArgb(Alpha, Red, Green, Blue)
    End Function

#End Region
#Region "internal code embedded cursor"
    ''' <summary>
    ''' ... 内嵌图标
    ''' </summary>
    Public Function getEmbeddedCursor(ByVal AsmName As String, ByVal CursorName As String)
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' The resource name is AsmName, a dot, then CursorName, so AsmName must match the
        ' namespace the cursor was embedded under. An unknown name gives a null stream.
        Dim rStream As System.IO.Stream = asm.GetManifestResourceStream(AsmName + "." + CursorName)
        Dim myCursor As System.Windows.Forms.Cursor = New System.Windows.Forms.Cursor(rStream)
        Return myCursor
    End Function
#End Region
#Region "文本文件写入"
    Private Sub AppendToFile(ByVal Pathfn As String, ByVal strData As Object)
        Dim se As IO.StreamWriter
        ' Appends only to existing files, and a missing file is skipped rather than created.
        If My.Computer.FileSystem.FileExists(Pathfn) = False Then Exit Sub
        se = FileIO.FileSystem.OpenTextFileWriter(Pathfn, True)
        se.WriteLine(strData)
        se.Close()
    End Sub
#End Region
#Region "GET 系统当前时间20130701215100000"
    Public Function GetYYYYMMDDHHmmss(Optional ByVal bolWithMillisecond As Boolean = False) As String
        Dim CurNow As Date = Date.Now
        Dim sYear As String = CurNow.Year.ToString
        Dim sMonth As String = CurNow.Month.ToString
        ' Pads to two digits, so month 7 becomes "07". The same padding follows for the day, hour,
        ' minute and second.
        If Val(sMonth) < 10 Then sMonth = "0" & sMonth

        Dim sDay As String = CurNow.Day.ToString
        If Val(sDay) < 10 Then sDay = "0" & sDay

        Dim sHour As String = CurNow.Hour.ToString
        If Val(sHour) < 10 Then sHour = "0" & sHour

        Dim sMinute As String = CurNow.Minute.ToString
        If Val(sMinute) < 10 Then sMinute = "0" & sMinute

        Dim sSecond As String = CurNow.Second.ToString
        If Val(sSecond) < 10 Then sSecond = "0" & sSecond
        Dim sMsecond As String = ""
        If bolWithMillisecond Then
            sMsecond = CurNow.Millisecond.ToString
            ' Pads milliseconds by their length to four digits. For example, 5 becomes "0005" and
            ' 123 becomes "0123".
            Select Case sMsecond.Length - 1
                Case 0
                    sMsecond = "000" & sMsecond
                Case 1
                    sMsecond = "00" & sMsecond
                Case 2
                    sMsecond = "0" & sMsecond
            End Select
        End If
        ' For example, 1 July 2013 21:51:00 without milliseconds gives "20130701215100".
        Return sYear & sMonth & sDay & sHour & sMinute & sSecond & sMsecond
    End Function
#End Region
End Module
