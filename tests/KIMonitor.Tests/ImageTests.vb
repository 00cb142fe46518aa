' Checks SVWinMonitor.fnImageCompare against generated PNG files: an identical pair must match,
' while a width change, a band of changed pixels and a missing second file must each make it
' return False. Each image goes to its own GUID-named temp file, so no two calls share a file.
Imports System.Drawing

Module ImageTests
    ' Saves a width x height white PNG with the first iBlueColumns columns blue.
    Private Function MakeImage(ByVal iWidth As Integer, ByVal iHeight As Integer, ByVal iBlueColumns As Integer) As String
        Dim sFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "KIMonitorTest" & Guid.NewGuid().ToString("N") & ".png")
        Using bmp As New Bitmap(iWidth, iHeight)
            For x As Integer = 0 To iWidth - 1
                For y As Integer = 0 To iHeight - 1
                    bmp.SetPixel(x, y, If(x < iBlueColumns, Color.Blue, Color.White))
                Next
            Next
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        Return sFile
    End Function

    Sub ImageCompare()
        Dim service As New SVWinMonitor
        Dim sBefore As String = MakeImage(100, 100, 0)
        Check(service.fnImageCompare(sBefore, MakeImage(100, 100, 0)), "same image gives True")
        Check(Not service.fnImageCompare(sBefore, MakeImage(107, 100, 0)), "width off by 7 gives False")
        ' Five blue columns out of 100 change 500 of the 10,000 pixels, the 5 percent named in the
        ' message.
        Check(Not service.fnImageCompare(sBefore, MakeImage(100, 100, 5)), "5 percent of pixels differing gives False")
        Check(Not service.fnImageCompare(sBefore, sBefore & ".missing"), "missing file gives False")
    End Sub
End Module
