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
                ' 005: the script that brings the second database's schema in line with the first
                If args.Length < 3 Then Return Usage()
                Dim source As New SqlSchema.DbCompare.db(args(1)), target As New SqlSchema.DbCompare.db(args(2))
                Try
                    source.SetValues()
                    target.SetValues()
                Catch ex As Exception
                    Console.Error.WriteLine("could not read the schema: " & ex.Message)
                    Return 1
                End Try
                If source.Tables IsNot Nothing Then
                    source.SortTable()
                    For Each t As SqlSchema.DbCompare.Table In source.SortedTable
                        Dim old As SqlSchema.DbCompare.Table = If(target.Tables Is Nothing, Nothing, target.Tables(t.Name))
                        Console.WriteLine(If(old Is Nothing, t.CreateTableScript() & vbCrLf & "GO", t.getDiffScript(old)))
                    Next
                End If
                If target.Tables IsNot Nothing Then
                    For Each t As SqlSchema.DbCompare.Table In target.Tables.Values
                        If source.Tables Is Nothing OrElse source.Tables(t.Name) Is Nothing Then Console.WriteLine(t.Drop() & vbCrLf & "GO")
                    Next
                End If
                PrintCode(source, SqlSchema.DbCompare.ObjectType.Functions, source.Functions, target.Functions)
                PrintCode(source, SqlSchema.DbCompare.ObjectType.view, source.View, target.View)
                PrintCode(source, SqlSchema.DbCompare.ObjectType.StoredProcedure, source.Storedprocedure, target.Storedprocedure)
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

    ' 005: a function, view or procedure missing from the target as it is stored, a changed one as ALTER.
    Sub PrintCode(ByVal d As SqlSchema.DbCompare.db, ByVal kind As SqlSchema.DbCompare.ObjectType, ByVal src As Hashtable, ByVal dst As Hashtable)
        If src Is Nothing Then Return
        For Each o As Object In src.Values
            Dim old As Object = If(dst Is Nothing, Nothing, dst(o.Name))
            If old Is Nothing Then
                Console.WriteLine(o.Value & vbCrLf & "GO")
            ElseIf old.Value <> o.Value Then
                Console.WriteLine(d.AlterScript(o.Value, kind) & vbCrLf & "GO")
            End If
        Next
    End Sub
End Module
