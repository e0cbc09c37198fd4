Imports ImgBarcodes

' Reads the barcodes in the image file named on the command line and prints each result.
Module Program
    WithEvents Reader As BarcodeReader

    Function Main(ByVal args As String()) As Integer
        Try
            Reader = New BarcodeReader()
        Catch ex As Exception
            Console.Error.WriteLine("BarcodeReader refused to start (no licence key): " & ex.Message)
            Return 1
        End Try
        Reader.BarcodeDirection = BarcodeReader.ScanDirection.All
        Reader.ReadBarcodes(args(0))
        Return 0
    End Function

    Sub Reader_Scan_Result(ByVal BarcodeType As String, ByVal Result As String) Handles Reader.Scan_Result
        Console.Write(BarcodeType & ": " & Result)
    End Sub
End Module
