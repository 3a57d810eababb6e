' Turns text into a 300×300 QR code with ZXing and saves it as a JPEG in a folder built from the
' RepPath setting, the database name and the transaction number. GenerateQRCode builds that path
' and creates the folder when absent, then calls SaveQrCode, which gets the bitmap from
' CreateQrCode and disposes it after writing. Failures are shown in a message box instead of being
' passed to the caller. Helpers also load an image from bytes and scale an image proportionally.
Imports SolleTix.Galnelin.DataLayer
Imports System.IO
Imports System.Drawing
Imports system
Imports System.Drawing.Imaging
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports system.drawing.Drawing2D
Imports System.Configuration
Namespace Global.SolleTix
Public Class QrCodeGenerator
    Sub GenerateQRCode(ByVal QrText As String, ByVal strTransNO As String, ByVal strDataBase As String)
        Try
            ' In Visual Basic a Nothing string equals "", so both empty and Nothing text skip all
            ' work and write no file.
            If QrText <> "" Then
                Dim appSettings As New System.Configuration.AppSettingsReader
                Dim strPath As String
                Dim qrContent = QrText
                ' For example, RepPath "C:\Rep\" with database "DB1" and transaction "T9" gives
                ' "C:\Rep\QRCodeImage\DB1\T9\EINV_QR_T9.jpeg", with the platform's separator.
                strPath = appSettings.GetValue("RepPath", GetType(System.String))
                Dim fileName As String = "EINV_QR_" + strTransNO + ".jpeg"
                Dim QrFolder As String = Path.Combine(strPath, "QRCodeImage", strDataBase, strTransNO)
                If Not Directory.Exists(QrFolder) Then
                    Directory.CreateDirectory(QrFolder)
                    If System.IO.File.Exists(Path.Combine(QrFolder, fileName)) = True Then
                        File.Delete(Path.Combine(QrFolder, fileName))
                    End If
                End If
                SaveQrCode(qrContent, Path.Combine(QrFolder, fileName), ImageFormat.Jpeg)
            End If
        Catch ex As Exception
            ' A missing RepPath setting or a file-system error ends here, so the caller gets no
            ' sign that no image was saved.
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Function byteArrayToImage(byteArrayIn As Byte()) As Image
        'convert byte to Images
        ' The image reads from the stream for its whole life, so the stream is left open.
        Dim ms As New MemoryStream(byteArrayIn)
        Return Image.FromStream(ms)
    End Function
    Private Shared Function resizeImage(imgToResize As Image, size As Size) As Image
        Dim originalWidth As Integer = imgToResize.Width
        Dim originalHeight As Integer = imgToResize.Height
        Dim percentage As Single = 0.0F
        Dim percentWidth As Single = 0.0F
        Dim percentHeight As Single = 0.0F
        percentWidth = CSng(size.Width) / CSng(originalWidth)
        percentHeight = CSng(size.Height) / CSng(originalHeight)
        ' Picking the smaller factor keeps the aspect ratio and fits the box: 600×300 into 300×300
        ' gives 0.5 and 1.0, so 0.5 wins and the result is 300×150.
        If percentHeight < percentWidth Then
            percentage = percentHeight
        Else
            percentage = percentWidth
        End If
        Dim newWidth As Integer = CInt(originalWidth * percentage)
        Dim newHeight As Integer = CInt(originalHeight * percentage)
        Dim newImage As Bitmap = New Bitmap(newWidth, newHeight)
        Dim g As Graphics = Graphics.FromImage(newImage)
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        g.DrawImage(imgToResize, 0, 0, newWidth, newHeight)
        ' Only the Graphics is released; the caller owns the returned bitmap and the source image.
        g.Dispose()
        Return newImage
    End Function
    Private Function CreateQrCode(data As String) As Bitmap
        ' UTF-8 lets non-ASCII text encode, and DisableECI leaves the charset marker out of the
        ' symbol.
        Dim qrCodeEncodingOptions As QrCodeEncodingOptions = New QrCodeEncodingOptions With {
            .CharacterSet = "UTF-8",
            .DisableECI = True,
            .Width = 300,
            .Height = 300
        }
        Dim qrCode As ZXing.BarcodeWriter = New ZXing.BarcodeWriter() With {
            .Format = BarcodeFormat.QR_CODE,
            .Options = qrCodeEncodingOptions
        }
        Return qrCode.Write(data)
    End Function

    Private Sub SaveQrCode(data As String, filename As String, imgFormat As ImageFormat)

        ' Using frees the GDI+ bitmap even if Save throws.
        Using qrCodeImage As Bitmap = CreateQrCode(data)
            qrCodeImage.Save(filename, imgFormat)
        End Using

    End Sub
End Class
End Namespace
