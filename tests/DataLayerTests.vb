Imports System.Drawing

Public Class DataLayerTests
    <Fact>
    Public Sub InvoiceQrCodeIsWrittenAsAReadableJpeg()
        Dim text As String = "GSTIN:27AAAAA0000A1Z5|INV-42|1180.00"
        Dim qr As New SolleTix.QrCodeGenerator
        qr.GenerateQRCode(text, "T42", "QrDb")
        Dim written As String = Path.Combine("TestOutput", "QRCodeImage", "QrDb", "T42", "EINV_QR_T42.jpeg")
        Assert.True(File.Exists(written), written)
        Using bmp As New Bitmap(written)
            Dim reader As New ZXing.BarcodeReader
            Dim result = reader.Decode(bmp)
            Assert.NotNull(result)
            Assert.Equal(text, result.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DeletingATransactionKeepsItsHeaderFirst()
        Dim m As Long = StandIn.Mark()
        Dim dl As New SolleTix.Galnelin.DataLayer.clsDataLayer("Books2024")
        dl.TransNo = "JV/0042"
        dl.UserID = "7"
        ' The stand-in returns no rows, so reading the delete's ErrMsg fails and the delete says False.
        Assert.False(dl.fnDeleteTrans())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Usp_InsertDayBookHdrDeletedData", sql)
        Assert.Contains("@TransNo='JV/0042'", sql)
        Assert.Contains("@UserID=7", sql)
        Assert.Contains("Usp_DeleteTrans 'JV/0042'", sql)
    End Sub
End Class
