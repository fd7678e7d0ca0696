''' <summary>
''' A host's part, no more: it opens the scanner, prints its identity and saves one print to each
''' path on the command line. Between two prints the finger must lift.
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        Dim oScanner As iMUGSFSG = New clsMUGSFSG()
        Dim sMessage As String = ""

        If oScanner.Initialize() = 1 Then
            Console.WriteLine(oScanner.LastError())
            Return 1
        End If
        Console.WriteLine("Make: " & oScanner.GetScannerMake())
        Console.WriteLine("Model: " & oScanner.GetScannerModel())
        Console.WriteLine("Serial number: " & oScanner.GetScannerSerialNumber())
        Console.WriteLine(oScanner.GetScannerSDK())
        Console.WriteLine("Image: " & oScanner.GetImageWidth() & " x " & oScanner.GetImageHeight())

        For Each sPath In args
            oScanner.LiveModeOn()
            Console.WriteLine("Place a finger for " & sPath)
            Do
                Application.DoEvents()
                If oScanner.EventShowMessage(sMessage) Then Console.WriteLine(sMessage)
                Threading.Thread.Sleep(10)
            Loop Until oScanner.EventPrintSuccess()
            If oScanner.SavePrintToFile(sPath) = 1 Then
                Console.WriteLine(oScanner.LastError())
            Else
                Console.WriteLine("Saved " & sPath)
            End If
        Next

        oScanner.Uninitialize()
        Return 0
    End Function
End Module
