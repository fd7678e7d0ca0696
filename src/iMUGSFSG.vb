''' <summary>
''' Defines the contract the host uses to drive the single-finger scanner. In clsMUGSFSG, Integer
''' results are 0 for success and 1 for failure, with LastError giving the text. The Event functions
''' are polled flags that reset once read.
''' </summary>
Public Interface iMUGSFSG
    Function LastError() As String
    Function GetScannerMake() As String
    Function GetScannerModel() As String
    Function GetScannerSerialNumber() As String
    Function GetScannerSDK() As String
    Function GetImageWidth() As Integer
    Function GetImageHeight() As Integer
    Sub SetAutoCaptureWait(ByVal iValue As Integer)
    Function IsCalibrated() As Boolean
    Function Initialize() As Integer
    Function Uninitialize() As Integer
    Function Options() As Integer
    Function LiveModeOn() As Integer
    Function LiveModeOff() As Integer
    Function SavePrintToFile(ByVal sFullFileName As String) As Integer
    Function EventPrintSuccess() As Boolean
    Function EventShowMessage(ByRef sMessage As String) As Boolean
End Interface
