' Stand-in for the SecuGen FDx SDK Pro and the single finger scanner it drives, with only the
' members that clsMUGSFSG calls. SGFPM_DEVICE names the attached model (FDP02, FDU02, FDU03 or
' FDU04); unset, no scanner is attached. SGFPM_FINGER is the path of an image file, and the finger
' is on the scanner while that file exists.

Public Enum SGFPMDeviceName
    DEV_FDP02
    DEV_FDU02
    DEV_FDU03
    DEV_FDU04
End Enum

Public Enum SGFPMError
    ERROR_NONE = 0
    ERROR_NO_IMAGE = 1
End Enum

Public Class SGFPMDeviceList
    Public DevName As SGFPMDeviceName
End Class

Public Class SGFPMDeviceInfoParam
    Public DeviceID As Integer
    Public DeviceSN() As Byte
    Public FWVersion As Integer
    Public ImageWidth As Integer
    Public ImageHeight As Integer
    Public ImageDPI As Integer
End Class

Public Class SGFingerPrintManager
    Private Const WM_FINGER = &H8100
    Private WithEvents m_oWatch As New Timer With {.Interval = 50}
    Private m_iWindow As Integer
    Private m_bFingerOn As Boolean = False
    Private m_sModel As String = Environment.GetEnvironmentVariable("SGFPM_DEVICE")

    Public ReadOnly Property NumberOfDevice As Integer
        Get
            Return If(String.IsNullOrEmpty(m_sModel), 0, 1)
        End Get
    End Property

    Public Function EnumerateDevice() As Integer
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function GetEnumDeviceInfo(ByVal iIndex As Integer, ByVal oDevice As SGFPMDeviceList) As Integer
        oDevice.DevName = [Enum].Parse(GetType(SGFPMDeviceName), "DEV_" & m_sModel)
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function Init(ByVal oDeviceName As SGFPMDeviceName) As Integer
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function OpenDevice(ByVal iDeviceId As Integer) As Integer
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function SetLedOn(ByVal bOn As Boolean) As Integer
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function Configure(ByVal iWindow As Integer) As Integer
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function GetDeviceInfo(ByVal oInfo As SGFPMDeviceInfoParam) As Integer
        oInfo.DeviceID = 1
        oInfo.DeviceSN = System.Text.Encoding.ASCII.GetBytes("SG" & m_sModel & "0001")
        oInfo.FWVersion = &H1020
        oInfo.ImageWidth = 260
        oInfo.ImageHeight = 300
        oInfo.ImageDPI = 500
        Return SGFPMError.ERROR_NONE
    End Function

    ''' <summary>
    ''' Writes ImageWidth x ImageHeight gray bytes of the finger image, row after row. A pixel
    ''' outside the file's picture is white.
    ''' </summary>
    Public Function GetImage(ByVal buffer() As Byte) As Integer
        Dim oInfo As New SGFPMDeviceInfoParam
        GetDeviceInfo(oInfo)
        Try
            Using oImage As New Bitmap(Environment.GetEnvironmentVariable("SGFPM_FINGER"))
                For j = 0 To oInfo.ImageHeight - 1
                    For i = 0 To oInfo.ImageWidth - 1
                        buffer(j * oInfo.ImageWidth + i) = 255
                        If i < oImage.Width And j < oImage.Height Then
                            Dim oColor = oImage.GetPixel(i, j)
                            buffer(j * oInfo.ImageWidth + i) = (CInt(oColor.R) + oColor.G + oColor.B) \ 3
                        End If
                    Next
                Next
            End Using
        Catch
            Return SGFPMError.ERROR_NO_IMAGE
        End Try
        Return SGFPMError.ERROR_NONE
    End Function

    ''' <summary>
    ''' The real SDK posts finger on and off messages to the window. Here a timer on the caller's
    ''' thread watches the finger file and hands each change to the window's WndProc.
    ''' </summary>
    Public Function EnableAutoOnEvent(ByVal bEnable As Boolean, ByVal iWindow As Integer) As Integer
        m_iWindow = iWindow
        m_bFingerOn = False
        m_oWatch.Enabled = bEnable
        Return SGFPMError.ERROR_NONE
    End Function

    Public Function CloseDevice() As Integer
        m_oWatch.Enabled = False
        Return SGFPMError.ERROR_NONE
    End Function

    Private Sub m_oWatch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_oWatch.Tick
        Dim bOn As Boolean = File.Exists(Environment.GetEnvironmentVariable("SGFPM_FINGER"))
        If bOn = m_bFingerOn Then Exit Sub
        m_bFingerOn = bOn
        Dim oWindow As Control = Control.FromHandle(New IntPtr(m_iWindow))
        Dim oMessage As Message = Message.Create(oWindow.Handle, WM_FINGER, New IntPtr(If(bOn, 1, 0)), IntPtr.Zero)
        GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oWindow, New Object() {oMessage})
    End Sub
End Class
