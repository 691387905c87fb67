' Describes one display column of numeric statistics and formats values for it. The statType picks
' defaults through SetDefaultProperties, and getValueString then uses those properties (sign,
' scaling, decimals, abbreviation, suffix) to build the text shown. Properties marked DataMember
' are carried by the data contract; MQL and divisor are not.
Imports System.Runtime.Serialization

<DataContract()> _
Public Class BaseColumn
    <DataMember()> _
    Public Property type As String
    Public Property MQL As String
    Enum eStatType
        eClose = 0
        eVolume = 1
        eDayPercent = 2
        eDayNet = 3
        ePortfolioPrice = 4
        ePortfolioDate = 5
        ePortfolioPercent = 6
        ePortfolioNet = 7
        ePortfolioShares = 8
        ePortfolioProfit = 9
        eDailyVolumeSurge = 10
        eOrderType = 11
        eOrderLimit = 12
        eOrderSubmitDate = 13
        eOrderExpires = 14
        ePositionType = 15
        eAsk = 16
        eBid = 17
    End Enum
    <DataMember()> _
    Public Property statType As eStatType
    Public Property divisor As Integer
    ''' <summary>
    ''' Only DecPlaces and Abbreviate are reset first. Header, colors, showPlus, Prefix and Suffix
    ''' keep their earlier values for types whose case does not set them, and types with no case,
    ''' such as eOrderType or eBid, get nothing else.
    ''' </summary>
    Public Sub SetDefaultProperties()
        DecPlaces = 2
        Abbreviate = False
        Select Case statType
            Case eStatType.eClose
                Header = "Price"
                Prefix = "$"
            Case eStatType.eVolume
                Header = "Volume"
                Abbreviate = True
                DecPlaces = 0
            Case eStatType.eDayPercent
                Header = "% Chg"
                upColor = "rgb(255,0,255)"
                DownColor = "rgb(255,0,0)"
                showPlus = True
                Suffix = "%"
            Case eStatType.eDayNet
                Header = "Net Chg"
                upColor = "rgb(255,0,255)"
                DownColor = "rgb(255,0,0)"
                showPlus = True

            ' The portfolio cases set no Header, so any header already on the column stays.
            Case eStatType.ePortfolioPercent
                upColor = "rgb(255,0,255)"
                DownColor = "rgb(255,0,0)"
                showPlus = True
                Suffix = "%"
            Case eStatType.ePortfolioNet
                upColor = "rgb(255,0,255)"
                DownColor = "rgb(255,0,0)"
                showPlus = True

            Case eStatType.ePortfolioShares
                DecPlaces = 0
            Case eStatType.ePortfolioProfit
                upColor = "rgb(255,0,255)"
                DownColor = "rgb(255,0,0)"
                showPlus = True
            Case eStatType.eDailyVolumeSurge
                Header = "Vol Buzz"
                upColor = "rgb(255,0,255)"
                DownColor = "rgb(255,0,0)"
                showPlus = True
                Suffix = "%" 'Could adjust how this is to make more sense...
                DecPlaces = 1
        End Select
    End Sub

    Public Function getValueString(val As Double) As String
        Dim mret As String = ""
        ' Dates are not formatted. Any positive value gives "Not Supported", and zero or a
        ' negative value gives "N/A", before any other property is used.
        If statType = eStatType.ePortfolioDate Then
            If val > 0 Then
                Return "Not Supported"
            Else
                Return "N/A"
            End If

        End If

        ' The plus sign is decided on the unscaled value. Zero gets no sign, and negatives take
        ' their minus from ToString.
        If showPlus AndAlso val > 0 Then mret &= "+"

        ' Volume is multiplied by 100 and DecPlaces is overwritten to 1 on the object itself, so
        ' later calls keep that precision. The divisor is ignored for volume.
        If statType = eStatType.eVolume Then
            val *= 100
            DecPlaces = 1
        ElseIf divisor > 0 Then
            val *= divisor
        End If

        ' Abbreviated values go through DisplayUtils.formatLargeNumber with the argument 1 and
        ' ignore DecPlaces. Otherwise the "N" format gives grouped digits, e.g. 1234.5 with
        ' DecPlaces 2 becomes 1,234.50 in an en-US culture.
        If Abbreviate Then
            mret &= DisplayUtils.formatLargeNumber(val, 1)
        Else
            mret &= val.ToString("N" & DecPlaces)
        End If

        ' For eDayPercent, 1.234 becomes "+1.23%".
        If Suffix IsNot Nothing Then mret &= Suffix

        Return mret
    End Function

    <DataMember()> _
    Public Property Rank As String = ""
    <DataMember()> _
    Public Property Width As Integer
    <DataMember()> _
    Public Property ZeroColor As String = ""
    <DataMember()> _
    Public Property upColor As String = ""
    <DataMember()> _
    Public Property DownColor As String = ""
    <DataMember()> _
    Public Property Abbreviate As Boolean = False

    <DataMember()> _
    Public Property Prefix As String = ""
    <DataMember()> _
    Public Property Suffix As String = ""
    <DataMember()> _
    Public Property DecPlaces As Integer = 2
    <DataMember()> _
    Public Property showPlus As Boolean = False
    <DataMember()> _
    Public Property ShowRank As Boolean = False
    <DataMember()> _
    Public Property RankColor As String = ""
    <DataMember()> _
    Public Property TF As Integer
    <DataMember()> _
    Public Property Header As String = ""
    <DataMember()> _
    Public Property TextAlign As String = ""
    <DataMember()> _
    Public Property hasRank As Boolean = False
End Class
