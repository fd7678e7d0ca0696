' Drives a SecuGen single-finger scanner through the SDK's SGFingerPrintManager and hands each
' captured print to the host as a BMP file. Initialize sets the SDK up for the first enumerated
' device and registers this window for finger messages. While live mode is set, WndProc turns a
' finger-on into a delayed TimerCapture tick, and the tick calls DoAutoCapture, which reads the
' image and writes it to the temporary file. The host then polls EventPrintSuccess and calls
' SavePrintToFile to move that file to its destination. Public methods return 0 on success and 1
' on failure, leaving the reason in m_sLastError.
Imports System.IO
Imports System.Drawing.Imaging

Public Class clsMUGSFSG
    Implements iMUGSFSG

    ''' <summary>
    ''' Started by a finger-on in live mode and fired after m_iAutoCaptureWait ms; the Tick handler
    ''' disables it before capturing, so it acts as a single shot.
    ''' </summary>
    Private WithEvents TimerCapture As New Timer

    Private m_sLastError As String = ""

    Private m_bInited As Boolean = False
    ''' <summary>
    ''' IsCalibrated returns this, and nothing in this class changes it, so it reports True.
    ''' </summary>
    Private m_bCalibrated As Boolean = True
    ''' <summary>
    ''' Set by LiveModeOn and cleared by LiveModeOff and after each successful capture, so every
    ''' print needs a new LiveModeOn.
    ''' </summary>
    Private m_bLive As Boolean = False
    Private m_bFingerOn As Boolean = False
    ''' <summary>
    ''' Set after a capture and cleared only by the finger-off message, so a finger left on the
    ''' sensor cannot trigger a second capture.
    ''' </summary>
    Private m_bLiftFinger As Boolean = False
    ''' <summary>
    ''' Milliseconds between finger-on and capture; SetAutoCaptureWait keeps it at 10 or more.
    ''' </summary>
    Private m_iAutoCaptureWait As Integer = 300

    Private m_iScannerDPI As Integer = 500
    Private m_sScannerMake As String = ""
    Private m_sScannerModel As String = ""
    Private m_sScannerSerialNumber As String = ""
    Private m_sScannerSDK As String = ""

    Private m_oFPM As SecuGen.FDxSDKPro.Windows.SGFingerPrintManager
    Private m_oDeviceList() As SecuGen.FDxSDKPro.Windows.SGFPMDeviceList
    Private m_oDeviceInfoParam As SecuGen.FDxSDKPro.Windows.SGFPMDeviceInfoParam
    Private m_oDeviceName As SecuGen.FDxSDKPro.Windows.SGFPMDeviceName
    Private m_iDeviceId As Integer
    Private m_iImageWidth As Integer
    Private m_iImageHeight As Integer

    ''' <summary>
    ''' A relative name, so it resolves against the process's current directory; DoAutoCapture
    ''' writes it and SavePrintToFile copies and deletes it.
    ''' </summary>
    Private m_sTempFileName As String = "tmpMUGSFSG.BMP"
    Private m_oMUGLSUICommon As New MUGLSUICommon.clsMUGLSUICommon

    ''' <summary>
    ''' Set by DoAutoCapture and cleared when EventPrintSuccess reads it, giving the host a one-shot
    ''' poll.
    ''' </summary>
    Private m_bPrintSuccess As Boolean = False
    Private m_bShowMessage As Boolean = False
    Private m_sMessage As String = ""

    ''' <summary>
    ''' Holds the most recent failure text; successful calls do not clear it.
    ''' </summary>
    Public Function LastError() As String Implements iMUGSFSG.LastError
        LastError = m_sLastError
    End Function
    Public Function GetScannerMake() As String Implements iMUGSFSG.GetScannerMake
        GetScannerMake = m_sScannerMake
    End Function
    Public Function GetScannerModel() As String Implements iMUGSFSG.GetScannerModel
        GetScannerModel = m_sScannerModel
    End Function
    Public Function GetScannerSerialNumber() As String Implements iMUGSFSG.GetScannerSerialNumber
        GetScannerSerialNumber = m_sScannerSerialNumber
    End Function
    Public Function GetScannerSDK() As String Implements iMUGSFSG.GetScannerSDK
        GetScannerSDK = m_sScannerSDK
    End Function
    Public Function GetImageWidth() As Integer Implements iMUGSFSG.GetImageWidth
        GetImageWidth = m_iImageWidth
    End Function
    Public Function GetImageHeight() As Integer Implements iMUGSFSG.GetImageHeight
        GetImageHeight = m_iImageHeight
    End Function
    Public Sub SetAutoCaptureWait(ByVal iValue As Integer) Implements iMUGSFSG.SetAutoCaptureWait
        m_iAutoCaptureWait = iValue
        ' For example, 0 or 5 becomes 10, while 300 stays 300.
        If m_iAutoCaptureWait < 10 Then m_iAutoCaptureWait = 10
    End Sub

    Public Function IsCalibrated() As Boolean Implements iMUGSFSG.IsCalibrated
        IsCalibrated = m_bCalibrated
    End Function
    ''' <summary>
    ''' Returns 0 if the SDK is already set up or setup succeeds; on any failure it returns 1 with
    ''' the reason in m_sLastError. The other device methods check m_bInited, so they need this to
    ''' succeed first.
    ''' </summary>
    Public Function Initialize() As Integer Implements iMUGSFSG.Initialize
        On Error GoTo PROC_ERR
        Dim oConv As New System.Text.ASCIIEncoding
        Dim iRC As Integer
        Dim i As Integer

        Initialize = 1

        If m_bInited Then
            Initialize = 0
            Exit Function
        End If

        m_oFPM = New SecuGen.FDxSDKPro.Windows.SGFingerPrintManager()
        iRC = m_oFPM.EnumerateDevice()
        ' The list is sized from NumberOfDevice and filled index by index; only entry 0 is used
        ' below.
        ReDim m_oDeviceList(m_oFPM.NumberOfDevice)
        For i = 0 To m_oFPM.NumberOfDevice - 1
            m_oDeviceList(i) = New SecuGen.FDxSDKPro.Windows.SGFPMDeviceList()
            m_oFPM.GetEnumDeviceInfo(i, m_oDeviceList(i))
        Next i
        ' The check comes after the loop, which runs no iterations when the count is 0.
        If m_oFPM.NumberOfDevice = 0 Then
            m_sLastError = "No SecuGen single finger device detected."
            Exit Function
        End If

        ' With several scanners attached, the first enumerated one is used.
        m_oDeviceName = m_oDeviceList(0).DevName
        m_iDeviceId = 255
        iRC = m_oFPM.Init(m_oDeviceName)
        If iRC <> SecuGen.FDxSDKPro.Windows.SGFPMError.ERROR_NONE Then
            m_sLastError = "Init() Error : " & Convert.ToString(iRC)
            Exit Function
        End If

        iRC = m_oFPM.OpenDevice(m_iDeviceId)
        If iRC <> SecuGen.FDxSDKPro.Windows.SGFPMError.ERROR_NONE Then
            m_sLastError = "OpenDevice() Error : " & Convert.ToString(iRC)
            Exit Function
        End If

        m_oFPM.SetLedOn(True)
        m_oDeviceInfoParam = New SecuGen.FDxSDKPro.Windows.SGFPMDeviceInfoParam()
        iRC = m_oFPM.GetDeviceInfo(m_oDeviceInfoParam)
        ' The device is already open at this point, so it is closed before failure is returned.
        If iRC <> SecuGen.FDxSDKPro.Windows.SGFPMError.ERROR_NONE Then
            m_sLastError = "GetDeviceInfo() Error : " & Convert.ToString(iRC)
            m_oFPM.CloseDevice()
            Exit Function
        End If

        m_sScannerMake = "SecuGen"
        If m_oDeviceName = SecuGen.FDxSDKPro.Windows.SGFPMDeviceName.DEV_FDP02 Then
            m_sScannerModel = "FDP02"
        ElseIf m_oDeviceName = SecuGen.FDxSDKPro.Windows.SGFPMDeviceName.DEV_FDU02 Then
            m_sScannerModel = "FDU02"
        ElseIf m_oDeviceName = SecuGen.FDxSDKPro.Windows.SGFPMDeviceName.DEV_FDU03 Then
            m_sScannerModel = "FDU03"
        ElseIf m_oDeviceName = SecuGen.FDxSDKPro.Windows.SGFPMDeviceName.DEV_FDU04 Then
            m_sScannerModel = "FDU04"
        Else
            m_sScannerModel = "UNKNOWN"
        End If
        ' DeviceSN is a byte array, decoded here as ASCII.
        m_sScannerSerialNumber = oConv.GetString(m_oDeviceInfoParam.DeviceSN)

        m_sScannerSDK = "DeviceId: " & Convert.ToString(m_oDeviceInfoParam.DeviceID)
        ' The firmware version is shown in hexadecimal on a second line.
        m_sScannerSDK = m_sScannerSDK & ControlChars.CrLf & "FW: " & Convert.ToString(m_oDeviceInfoParam.FWVersion, 16)
        m_iImageWidth = m_oDeviceInfoParam.ImageWidth
        m_iImageHeight = m_oDeviceInfoParam.ImageHeight
        ' Width and height size the capture buffer and the bitmap in DoAutoCapture.
        m_iScannerDPI = m_oDeviceInfoParam.ImageDPI

        ' Makes the SDK post finger-on and finger-off messages to this window for WndProc; the LED
        ' then stays off until a finger arrives.
        m_oFPM.EnableAutoOnEvent(True, Me.Handle.ToInt32())
        m_oFPM.SetLedOn(False)

        m_bInited = True

        Initialize = 0
    PROC_EXIT:
        Exit Function
    PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Returns 0 at once when nothing is open; otherwise it blinks the LED for 100 ms, closes the
    ''' device and releases the manager so Initialize can run again.
    ''' </summary>
    Public Function Uninitialize() As Integer Implements iMUGSFSG.Uninitialize
        On Error GoTo PROC_ERR

        Uninitialize = 1

        If Not m_bInited Then
            Uninitialize = 0
            Exit Function
        End If
        ' A capture still waiting on its timer would run against the closed device.
        TimerCapture.Enabled = False
        m_oFPM.SetLedOn(True)
        System.Threading.Thread.Sleep(100)
        m_oFPM.SetLedOn(False)
        m_oFPM.CloseDevice()
        m_oFPM = Nothing
        m_bInited = False

        Uninitialize = 0
    PROC_EXIT:
        Exit Function
    PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Passes this window's handle to the SDK's Configure call; it needs a successful Initialize.
    ''' </summary>
    Public Function Options() As Integer Implements iMUGSFSG.Options
        On Error GoTo PROC_ERR

        Options = 1

        If Not m_bInited Then
            m_sLastError = "SDK not initialized."
            Exit Function
        End If
        m_oFPM.Configure(Me.Handle.ToInt32())
        Options = 0
    PROC_EXIT:
        Exit Function
    PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function
    Public Function LiveModeOff() As Integer Implements iMUGSFSG.LiveModeOff
        On Error GoTo PROC_ERR

        LiveModeOff = 1

        If Not m_bInited Then
            m_sLastError = "SDK not initialized."
            Exit Function
        End If
        ' Also stops a capture that a finger-on event has already started.
        m_bLive = False
        TimerCapture.Enabled = False
        LiveModeOff = 0
    PROC_EXIT:
        Exit Function
    PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function
    ''' <summary>
    ''' Only arms capture; the capture itself starts from the next finger-on message.
    ''' </summary>
    Public Function LiveModeOn() As Integer Implements iMUGSFSG.LiveModeOn
        On Error GoTo PROC_ERR

        LiveModeOn = 1

        If Not m_bInited Then
            m_sLastError = "SDK not initialized."
            Exit Function
        End If
        m_bLive = True
        LiveModeOn = 0
    PROC_EXIT:
        Exit Function
    PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Expects a capture written by DoAutoCapture, and an existing target file is overwritten.
    ''' </summary>
    Public Function SavePrintToFile(ByVal sFullFileName As String) As Integer Implements iMUGSFSG.SavePrintToFile
        On Error GoTo PROC_ERR

        SavePrintToFile = 1

        If Not m_bInited Then
            m_sLastError = "SDK not initialized."
            Exit Function
        End If

        ' The capture is copied over the target and then removed. If no capture has happened since
        ' the last save, the copy fails and the target is left as it was.
        File.Copy(m_sTempFileName, sFullFileName, True)
        File.Delete(m_sTempFileName)

        SavePrintToFile = 0
    PROC_EXIT:
        Exit Function
    PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Handles the SDK's finger message, where WParam 1 means the finger was placed and 0 means it
    ''' was lifted. sPart records the last step reached, so an error message names it.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef msg As Message)
        Const WM_FPM_FINGERON = &H8100
        Dim sPart As String = "start"
        On Error GoTo PROC_ERR

        sPart = "if"
        If msg.Msg = WM_FPM_FINGERON Then
            sPart = "iff"
            If msg.WParam.ToInt32() = 1 Then
                m_bFingerOn = True

                ' Capture starts only in live mode and only after the finger from the previous
                ' capture has been lifted.
                If m_bLive = True And m_bLiftFinger = False Then
                    sPart = "on"
                    m_oFPM.SetLedOn(True)
                    sPart = "interval"
                    TimerCapture.Interval = m_iAutoCaptureWait
                    TimerCapture.Enabled = True
                End If
            ElseIf msg.WParam.ToInt32() = 0 Then
                sPart = "off"
                m_bFingerOn = False
                m_bLiftFinger = False
                ' Failures while stopping the timer or the LED are ignored, so a lift never raises
                ' a message box.
                On Error Resume Next
                TimerCapture.Enabled = False
                m_oFPM.SetLedOn(False)
                On Error GoTo PROC_ERR
            End If
        End If

        sPart = "base"
        ' Every message, including the finger ones, still reaches the base window procedure.
        MyBase.WndProc(msg)
PROC_EXIT:
        Exit Sub
PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & ") - " & sPart & ": " & Err.Number & " - " & Err.Description
        MsgBox(m_sLastError, MsgBoxStyle.OkOnly, "SF SG Control")
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' A failed capture is shown in a message box. Live mode and m_bLiftFinger are left unchanged,
    ''' so the next finger-on retries.
    ''' </summary>
    Private Sub TimerCapture_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerCapture.Tick
        Dim iRC As Integer

        TimerCapture.Enabled = False
        On Error GoTo PROC_ERR

        iRC = DoAutoCapture()
        ' Any nonzero return code counts as True here.
        If iRC Then
            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, "SF SG Control")
            Exit Sub
        End If

PROC_EXIT:
        Exit Sub
PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        MsgBox(m_sLastError, MsgBoxStyle.OkOnly, "SF SG Control")
        Resume PROC_EXIT
    End Sub

    ''' <summary>
    ''' Reads one grayscale frame and writes it as a BMP to m_sTempFileName. It then sets
    ''' m_bLiftFinger and m_bPrintSuccess and clears m_bLive, returning 0, or 1 with m_sLastError on
    ''' failure.
    ''' </summary>
    Private Function DoAutoCapture() As Integer
        Dim i, j, iValue As Integer
        Dim iRC As Integer
        Dim oImage As Bitmap

        DoAutoCapture = 1

        On Error GoTo PROC_ERR

        ' VB array bounds are upper indexes, so this holds width*height+1 bytes.
        Dim imageBuffer(m_iImageWidth * m_iImageHeight) As Byte
        iRC = m_oFPM.GetImage(imageBuffer)
        If iRC <> SecuGen.FDxSDKPro.Windows.SGFPMError.ERROR_NONE Then
            ' The LED is switched off on both the failure and the success path.
            m_oFPM.SetLedOn(False)
            m_sLastError = "GetImage() Error : " & Convert.ToString(iRC)
            Exit Function
        End If
        m_oFPM.SetLedOn(False)

        oImage = New Bitmap(m_iImageWidth, m_iImageHeight)
        For i = 0 To oImage.Width - 1
            For j = 0 To oImage.Height - 1
                ' The buffer is row-major with one byte per pixel: with width 260, pixel (3, 2) is
                ' byte 2*260+3 = 523, and its value is used for R, G and B alike.
                iValue = imageBuffer(j * m_iImageWidth + i)
                oImage.SetPixel(i, j, Color.FromArgb(iValue, iValue, iValue))
            Next
        Next
        ' Overwrites any earlier capture that has not yet been saved.
        oImage.Save(m_sTempFileName, ImageFormat.Bmp)
        oImage.Dispose()

        m_bLiftFinger = True
        m_bPrintSuccess = True
        m_bLive = False

        DoAutoCapture = 0
PROC_EXIT:
        Exit Function
PROC_ERR:
        m_sLastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod().Name & "): " & Err.Number & " - " & Err.Description
        Resume PROC_EXIT
    End Function

    ''' <summary>
    ''' Returns whether a capture finished since the last call and then resets the flag, so each
    ''' print is reported once.
    ''' </summary>
    Public Function EventPrintSuccess() As Boolean Implements iMUGSFSG.EventPrintSuccess
        EventPrintSuccess = m_bPrintSuccess
        m_bPrintSuccess = False
    End Function
    ''' <summary>
    ''' Hands back the pending-message flag, with its text through sMessage, and then clears both.
    ''' </summary>
    Public Function EventShowMessage(ByRef sMessage As String) As Boolean Implements iMUGSFSG.EventShowMessage
        EventShowMessage = m_bShowMessage
        sMessage = m_sMessage
        m_bShowMessage = False
        m_sMessage = ""
    End Function

End Class
