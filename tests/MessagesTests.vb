Imports libMessages.Personalpack.Messages

Public Class MessagesTests
    <Fact>
    Public Sub ValidFormListsOnlyTheEmptyCompulsoryField()
        Dim msg As New clsMessages
        ' Labels, Values and Types are parallel arrays read by the same index. A type-0 field made
        ' only of spaces counts as empty.
        msg.Labels = New String() {"Account Name", "Opening Balance"}
        msg.Values = New String() {"Cash", "  "}
        msg.Types = New Integer() {0, 0}
        Dim text As String = msg.fnIsValidForm()
        Assert.StartsWith("Following are compulsory field/s:", text)
        Assert.Contains("Opening Balance", text)
        Assert.DoesNotContain("Account Name", text)
    End Sub

    <Fact>
    Public Sub NumericFieldOfZeroCountsAsMissing()
        Dim msg As New clsMessages
        msg.Labels = New String() {"Amount", "Rate"}
        ' For type 1, "0.00" counts as missing, but "12abc" is not reported.
        msg.Values = New String() {"0.00", "12abc"}
        msg.Types = New Integer() {1, 1}
        Dim text As String = msg.fnIsValidForm()
        Assert.Contains("Amount", text)
        Assert.DoesNotContain("Rate", text)
        msg.Values = New String() {"5", "7"}
        ' With every value filled and non-zero, the result is an empty string.
        Assert.Equal("", msg.fnIsValidForm())
    End Sub
End Class
