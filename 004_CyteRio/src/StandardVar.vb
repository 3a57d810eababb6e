''' <summary>
''' Holds fixed text labels for capital gain and loss categories as public instance string fields.
''' Each asset kind (shares, bonds, debentures, mutual fund, other investments) has four labels:
''' long or short term, each as gain or loss. There is also a mixed-case share gain/loss label for
''' business and three speculation labels. The fields are neither Shared nor constants, so a caller
''' needs an instance, and assigning to a field changes only that instance.
''' </summary>
Public Class StandardVar
    Public pbstrShareGainLossBusiness As String = "Share Gain/Loss (Business)"
    Public pbstrShareLongTermLoss As String = "LONG TERM CAPITAL LOSS-SHARES"
    Public pbstrShareShortTermLoss As String = "SHORT TERM CAPITAL LOSS-SHARES"
    Public pbstrSharelongTermGain As String = "LONG TERM CAPITAL GAIN-SHARES"
    Public pbstrShareShortTermGain As String = "SHORT TERM CAPITAL GAIN-SHARES"
    Public pbstrBondLongTermLoss As String = "LONG TERM CAPITAL LOSS-BONDS"
    Public pbstrBondShortTermLoss As String = "SHORT TERM CAPITAL LOSS-BONDS"
    Public pbstrBondlongTermGain As String = "LONG TERM CAPITAL GAIN-BONDS"
    Public pbstrBondShortTermGain As String = "SHORT TERM CAPITAL GAIN-BONDS"
    Public pbstrDebLongTermLoss As String = "LONG TERM CAPITAL LOSS-DEBENTURES"
    Public pbstrDebShortTermLoss As String = "SHORT TERM CAPITAL LOSS-DEBENTURES"
    Public pbstrDeblongTermGain As String = "LONG TERM CAPITAL GAIN-DEBENTURES"
    Public pbstrDebShortTermGain As String = "SHORT TERM CAPITAL GAIN-DEBENTURES"
    Public pbstrMFlongTermLoss As String = "LONG TERM CAPITAL LOSS-MUTUAL FUND"
    Public pbstrMFShortTermLoss As String = "SHORT TERM CAPITAL LOSS-MUTUAL FUND"
    Public pbstrMFlongTermGain As String = "LONG TERM CAPITAL GAIN-MUTUAL FUND"
    Public pbstrMFShortTermGain As String = "SHORT TERM CAPITAL GAIN-MUTUAL FUND"
    Public pbstrOIlongTermLoss As String = "LONG TERM CAPITAL LOSS-OTHER INV."
    Public pbstrOIShortTermLoss As String = "SHORT TERM CAPITAL LOSS-OTHER INV."
    Public pbstrOIlongTermGain As String = "LONG TERM CAPITAL GAIN-OTHER INV."
    Public pbstrOIShortTermGain As String = "SHORT TERM CAPITAL GAIN-OTHER INV."

    Public pbstrCommoditySpec As String = "COMMODITY SPECULATION"
    Public pbstrCurrencySpec As String = "CURRENCY SPECULATION"
    Public pbstrFOSpec As String = "FO SPECULATION"
End Class
