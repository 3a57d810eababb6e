' Short examples of the library parts, called the way a caller would call them.
' Usage: mono Examples.exe messages | qr TEXT
Module Program
    Function Main(args As String()) As Integer
        Dim job As String = If(args.Length > 0, args(0).ToLowerInvariant(), "")
        Select Case job
            Case "messages"
                ' 002: check a form whose compulsory "Narration" field is empty
                Dim msg As New libMessages.Personalpack.Messages.clsMessages
                msg.Labels = New String() {"Account Name", "Narration"}
                msg.Values = New String() {"Cash", ""}
                msg.Types = New Integer() {0, 0}
                Console.WriteLine(msg.fnIsValidForm())
            Case "qr"
                ' 001: the invoice QR code, written as a JPEG under the RepPath setting
                Dim text As String = If(args.Length > 1, args(1), "INV-1")
                Call New SolleTix.QrCodeGenerator().GenerateQRCode(text, "EXAMPLE", "ExampleDb")
                Dim appSettings As New System.Configuration.AppSettingsReader
                Console.WriteLine(IO.Path.GetFullPath(IO.Path.Combine(appSettings.GetValue("RepPath", GetType(String)), "QRCodeImage", "ExampleDb", "EXAMPLE", "EINV_QR_EXAMPLE.jpeg")))
            Case Else
                Console.WriteLine("usage: Examples.exe messages | qr TEXT")
                Return 1
        End Select
        Return 0
    End Function
End Module
