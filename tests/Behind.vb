Imports System.Reflection
Imports System.Runtime.Serialization
Imports ImgBarcodes

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' No licence key exists, so the tests begin behind the licence checks: each object is made
''' without its constructor, then given what the constructor sets besides the licence.
''' </summary>
Module Behind
    Function Reader() As BarcodeReader
        Dim r As BarcodeReader = CType(FormatterServices.GetUninitializedObject(GetType(BarcodeReader)), BarcodeReader)
        GetType(BarcodeReader).GetField("NumberTypes", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(r, 8)
        r.BarcodeType = BarcodeReader.Barcode_Type.Auto
        Return r
    End Function
End Module
