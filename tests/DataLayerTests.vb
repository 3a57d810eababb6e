Imports System.Drawing

Public Class DataLayerTests
    <Fact>
    Public Sub InvoiceQrCodeIsWrittenAsAReadableJpeg()
        Dim text As String = "GSTIN:27AAAAA0000A1Z5|INV-42|1180.00"
        Dim qr As New SolleTix.QrCodeGenerator
        ' The expected file sits under TestOutput\QRCodeImage, then a folder named by the third
        ' argument and one named by the second, as EINV_QR_ plus the second argument.
        qr.GenerateQRCode(text, "T42", "QrDb")
        Dim written As String = Path.Combine("TestOutput", "QRCodeImage", "QrDb", "T42", "EINV_QR_T42.jpeg")
        Assert.True(File.Exists(written), written)
        Using bmp As New Bitmap(written)
            ' ZXing must read the saved JPEG back to the exact input text, pipes included.
            Dim reader As New ZXing.BarcodeReader
            Dim result = reader.Decode(bmp)
            Assert.NotNull(result)
            Assert.Equal(text, result.Text)
        End Using
    End Sub
End Class
