' Short examples of the library parts, called the way a caller would call them.
' Usage: mono Examples.exe messages | qr TEXT | ais FILE PAN DOB | schema CONNSTRING1 CONNSTRING2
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
            Case "ais"
                ' 004: preview an AIS download (.json or .pdf); a JSON file's password is the PAN in
                ' lower case followed by the date of birth as ddMMyyyy
                If args.Length < 4 Then Console.WriteLine("usage: Examples.exe ais FILE PAN DOB(ddMMyyyy)") : Return 1
                Dim ais As New CyteRio.clsBLAISImport With {.JSONPassword = args(2).ToLowerInvariant() & args(3)}
                Dim preview = ais.fnPreviewAISFile(args(1))
                If preview.ErrorMessage <> "" Then Console.WriteLine(preview.ErrorMessage) : Return 1
                Console.WriteLine("PAN {0}, assessment year {1}: {2} records (salary {3}, capital gains {4}, other sources {5}, business {6})",
                    preview.PAN, preview.AssessmentYear, preview.TotalRecords, preview.SalaryCount,
                    preview.CapitalGainsCount, preview.OtherSourcesCount, preview.BusinessCount)
            Case "schema"
                ' 005: bring the second database's schema in line with the first: the library reads both
                ' catalogs and sends the merge scripts to the second database; then the first's functions,
                ' views and procedures as one script
                If args.Length < 3 Then Return Usage()
                Dim source As New SqlSchema.DbCompare.db(args(1)), target As New SqlSchema.DbCompare.db(args(2))
                Try
                    source.SetValues()
                    target.SetValues()
                Catch ex As Exception
                    Console.Error.WriteLine("could not read the schema: " & ex.Message)
                    Return 1
                End Try
                source.MeargeDB(target)
                Console.WriteLine("merge scripts sent to database {0} on {1}", target.Conn.Database, target.Conn.DataSource)
                Console.WriteLine(source.FnGetScript())
            Case Else
                Return Usage()
                Return 1
        End Select
        Return 0
    End Function

    Function Usage() As Integer
        Console.WriteLine("usage: Examples.exe messages | qr TEXT | ais FILE PAN DOB | schema CONNSTRING1 CONNSTRING2")
        Return 1
    End Function
End Module
