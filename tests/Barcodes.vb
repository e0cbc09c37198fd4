Imports ImgBarcodes

Public Class BarcodeTests
    <Fact>
    Sub LicenceRefusesWithoutKey()
        Assert.ThrowsAny(Of Exception)(Function() New BarcodeReader())
    End Sub
End Class
