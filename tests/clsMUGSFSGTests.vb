' The SecuGen stand-in reads process-wide environment variables, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives clsMUGSFSG as a host does, on the SecuGen stand-in: the finger is on while the file
''' that SGFPM_FINGER names exists. Each test runs in a directory of its own, where captures land.
''' </summary>
Public Class clsMUGSFSGTests
    Implements IDisposable

    ''' <summary>
    ''' Tests clsMUGSFSG on the SecuGen library, which reads the model from SGFPM_DEVICE and treats
    ''' the finger as present while the file named by SGFPM_FINGER exists. The constructor makes a
    ''' fresh temporary directory current and writes a gray gradient image, while FingerOn and
    ''' FingerOff copy and delete that image to press and lift the finger. PumpForPrint pumps
    ''' messages so the library's timer and the scanner's window events run on the test thread.
    ''' Dispose uninitializes the scanner, restores the start directory and only then deletes the
    ''' temporary one.
    ''' </summary>
    Private ReadOnly m_sStartDirectory As String = Directory.GetCurrentDirectory()
    Private ReadOnly m_sDirectory As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly m_sImage As String = Path.Combine(m_sDirectory, "image.bmp")
    Private ReadOnly m_sFinger As String = Path.Combine(m_sDirectory, "finger.bmp")
    Private ReadOnly m_oScanner As New clsMUGSFSG

    Public Sub New()
        Directory.CreateDirectory(m_sDirectory)
        Directory.SetCurrentDirectory(m_sDirectory)
        Environment.SetEnvironmentVariable("SGFPM_DEVICE", "FDU03")
        Environment.SetEnvironmentVariable("SGFPM_FINGER", m_sFinger)
        Using oImage As New Bitmap(200, 120)
            For i = 0 To oImage.Width - 1
                For j = 0 To oImage.Height - 1
                    ' Red, green and blue are equal, so GetImage's average returns the same gray
                    ' and the pixel comparison can match exactly; pixel (3, 4) is 7, and (199,
                    ' 119) gives 318 Mod 256 = 62.
                    oImage.SetPixel(i, j, Color.FromArgb((i + j) Mod 256, (i + j) Mod 256, (i + j) Mod 256))
                Next
            Next
            oImage.Save(m_sImage, Imaging.ImageFormat.Bmp)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oScanner.Uninitialize()
        m_oScanner.Dispose()
        Directory.SetCurrentDirectory(m_sStartDirectory)
        Directory.Delete(m_sDirectory, True)
    End Sub

    Private Sub FingerOn()
        ' Overwriting lets FingerOn run even if the finger file is still there.
        File.Copy(m_sImage, m_sFinger, True)
    End Sub

    Private Sub FingerOff()
        File.Delete(m_sFinger)
    End Sub

    ''' <summary>
    ''' Pumps the form's messages for up to iMilliseconds, and returns whether a print came.
    ''' </summary>
    Private Function PumpForPrint(ByVal iMilliseconds As Integer) As Boolean
        ' The loop stops at the deadline or at the first print, and DoEvents is what lets the
        ' timer tick and the scanner's window messages arrive.
        Dim dEnd As Date = Date.Now.AddMilliseconds(iMilliseconds)
        Do While Date.Now < dEnd
            Application.DoEvents()
            If m_oScanner.EventPrintSuccess() Then Return True
            Threading.Thread.Sleep(10)
        Loop
        Return False
    End Function

    <Theory>
    <InlineData("FDP02")>
    <InlineData("FDU02")>
    <InlineData("FDU03")>
    <InlineData("FDU04")>
    Public Sub InitializeReadsTheScannerIdentity(ByVal sModel As String)
        ' Overrides the constructor's FDU03 before Initialize runs.
        Environment.SetEnvironmentVariable("SGFPM_DEVICE", sModel)
        Assert.Equal(0, m_oScanner.Initialize())
        Assert.Equal("clsMUGSFSG", m_oScanner.Name)
        Assert.Equal("SecuGen", m_oScanner.GetScannerMake())
        Assert.Equal(sModel, m_oScanner.GetScannerModel())
        Assert.Equal("SG" & sModel & "0001", m_oScanner.GetScannerSerialNumber())
        ' FW shows FWVersion &H1020 in hexadecimal digits.
        Assert.Equal("DeviceId: 1" & vbCrLf & "FW: 1020", m_oScanner.GetScannerSDK())
        Assert.Equal(260, m_oScanner.GetImageWidth())
        Assert.Equal(300, m_oScanner.GetImageHeight())
        Assert.True(m_oScanner.IsCalibrated())
        ' A second Initialize on an open scanner still reports success.
        Assert.Equal(0, m_oScanner.Initialize())
    End Sub

    <Fact>
    Public Sub InitializeWithNoScannerFails()
        ' With SGFPM_DEVICE unset, NumberOfDevice is 0.
        Environment.SetEnvironmentVariable("SGFPM_DEVICE", Nothing)
        Assert.Equal(1, m_oScanner.Initialize())
        Assert.Equal("No SecuGen single finger device detected.", m_oScanner.LastError())
    End Sub

    <Fact>
    Public Sub CallsBeforeInitializeFail()
        ' SavePrintToFile needs an argument, so it is wrapped in a lambda to fit Func(Of Integer).
        For Each oCall As Func(Of Integer) In {AddressOf m_oScanner.Options, AddressOf m_oScanner.LiveModeOn,
                AddressOf m_oScanner.LiveModeOff, Function() m_oScanner.SavePrintToFile("print.bmp")}
            Assert.Equal(1, oCall())
            Assert.Equal("SDK not initialized.", m_oScanner.LastError())
        Next
    End Sub

    <Fact>
    Public Sub OptionsConfiguresTheScanner()
        m_oScanner.Initialize()
        Assert.Equal(0, m_oScanner.Options())
    End Sub

    <Fact>
    Public Sub UninitializeLetsInitializeOpenTheScannerAgain()
        m_oScanner.Initialize()
        Assert.Equal(0, m_oScanner.Uninitialize())
        Assert.Equal(1, m_oScanner.LiveModeOn())
        Assert.Equal(0, m_oScanner.Initialize())
        Assert.Equal(0, m_oScanner.LiveModeOn())
    End Sub

    <Fact>
    Public Sub AutoCaptureSavesTheFingerImageOnce()
        Dim sMessage As String = Nothing
        Dim sPrint As String = Path.Combine(m_sDirectory, "print.bmp")
        ' An existing file at the path shows that the save overwrites it.
        File.WriteAllText(sPrint, "an older print")
        m_oScanner.Initialize()
        Assert.Equal(0, m_oScanner.LiveModeOn())
        FingerOn()

        Assert.True(PumpForPrint(5000))
        ' EventPrintSuccess already returned True inside PumpForPrint, so False here shows it
        ' reports each print once.
        Assert.False(m_oScanner.EventPrintSuccess())
        Assert.False(m_oScanner.EventShowMessage(sMessage))
        Assert.Equal("", sMessage)
        Assert.Equal(0, m_oScanner.SavePrintToFile(sPrint))
        Using oImage As New Bitmap(m_sImage), oPrint As New Bitmap(sPrint)
            ' The print keeps the scanner's 260 x 300 size, and only the 200 x 120 area of the
            ' source is compared.
            Assert.Equal(New Size(260, 300), oPrint.Size)
            For i = 0 To oImage.Width - 1
                For j = 0 To oImage.Height - 1
                    Assert.Equal(oImage.GetPixel(i, j).ToArgb(), oPrint.GetPixel(i, j).ToArgb())
                Next
            Next
        End Using

        ' Once the print is saved, a second save fails and leaves the saved file in place.
        Assert.Equal(1, m_oScanner.SavePrintToFile(sPrint))
        Assert.StartsWith("Error (clsMUGSFSG.SavePrintToFile)", m_oScanner.LastError())
        Assert.True(File.Exists(sPrint))
    End Sub

    <Fact>
    Public Sub FingerLeftOnIsNotCapturedTwice()
        ' A 10 ms wait makes the capture follow the finger-on quickly.
        m_oScanner.SetAutoCaptureWait(10)
        m_oScanner.Initialize()
        m_oScanner.LiveModeOn()
        FingerOn()
        Assert.True(PumpForPrint(5000))

        ' The SDK may post finger-on again while the finger stays on.
        m_oScanner.LiveModeOn()
        ' The message uses the same number, 0x8100, and the same wParam of 1 that the library's
        ' timer sends for a finger-on.
        GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(m_oScanner,
            {Message.Create(m_oScanner.Handle, &H8100, New IntPtr(1), IntPtr.Zero)})
        ' A repeated finger-on while the finger stays down yields no print, lifting alone yields
        ' none, and only a new press captures.
        Assert.False(PumpForPrint(1000))
        FingerOff()
        Assert.False(PumpForPrint(300))
        FingerOn()
        Assert.True(PumpForPrint(5000))
    End Sub

    <Fact>
    Public Sub LiftingBeforeTheWaitCancelsTheCapture()
        m_oScanner.SetAutoCaptureWait(1500)
        m_oScanner.Initialize()
        m_oScanner.LiveModeOn()
        FingerOn()
        ' 500 ms falls inside the 1500 ms wait, so no print has come yet.
        Assert.False(PumpForPrint(500))
        FingerOff()
        Assert.False(PumpForPrint(1500))
        ' This relative path resolves in the test directory that the constructor made current.
        Assert.False(File.Exists("tmpMUGSFSG.BMP"))
    End Sub

    <Fact>
    Public Sub LiveModeOffStopsAStartedCapture()
        m_oScanner.SetAutoCaptureWait(1500)
        m_oScanner.Initialize()
        m_oScanner.LiveModeOn()
        FingerOn()
        Assert.False(PumpForPrint(500))
        ' Turning live mode off during the wait cancels the pending capture.
        Assert.Equal(0, m_oScanner.LiveModeOff())
        Assert.False(PumpForPrint(1500))
        Assert.False(File.Exists("tmpMUGSFSG.BMP"))
    End Sub

End Class
