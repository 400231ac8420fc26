''' <summary>
''' The Dravovan GS1 label of a herb pack, read from the raw code that a scanner gives: GS1 element
''' strings one after another, each an application identifier (AI) followed by its data.
'''   (01)  GTIN, 14 digits, fixed length; the code starts with it
'''   (17)  expiry date YYMMDD, 6 digits, fixed length; day 00 is the month's last day
'''   (10)  batch number, up to 20 characters
'''   (21)  serial number, up to 20 characters
'''   (240) herb id, up to 30 characters
'''   (91)  weight in grams, a decimal number, up to 10 characters
'''   (92)  ratio, a decimal number, up to 10 characters
'''   (93)  outer pack number, up to 20 characters
'''   (94)  label version, up to 10 characters
''' A variable-length field ends at the group separator (FNC1, ASCII 29) or at the end of the code;
''' a separator after a fixed-length field is allowed too. A code fits the spec only when it holds
''' each of these identifiers exactly once and nothing else.
''' </summary>
Public Class DravovanGs1

    Private Const GS As Char = ChrW(29)
    ' The length of each AI's data; a negative length is the most that a variable-length field takes.
    Private Shared ReadOnly dicLayout As New Dictionary(Of String, Integer) From {
        {"01", 14}, {"17", 6}, {"10", -20}, {"21", -20}, {"240", -30}, {"91", -10}, {"92", -10}, {"93", -20}, {"94", -10}}
    Private dicField As New Dictionary(Of String, String)
    Private bSpec As Boolean
    Private dtExpiry As Date
    Private dWeight As Double
    Private dRatio As Double

    Public Sub New(ByVal psCode As String)
        bSpec = parse(psCode)
    End Sub

    Public ReadOnly Property IsDravovanGs1Spec() As Boolean
        Get
            Return bSpec
        End Get
    End Property

    Public ReadOnly Property HerbID() As String
        Get
            Return field("240")
        End Get
    End Property

    Public ReadOnly Property BatchNo() As String
        Get
            Return field("10")
        End Get
    End Property

    Public ReadOnly Property ExpiryDt() As Date
        Get
            Return dtExpiry
        End Get
    End Property

    Public ReadOnly Property Weight() As Double
        Get
            Return dWeight
        End Get
    End Property

    Public ReadOnly Property Ratio() As Double
        Get
            Return dRatio
        End Get
    End Property

    Public ReadOnly Property Sn() As String
        Get
            Return field("21")
        End Get
    End Property

    Public ReadOnly Property PackNo() As String
        Get
            Return field("93")
        End Get
    End Property

    Public ReadOnly Property LabelVer() As String
        Get
            Return field("94")
        End Get
    End Property

    Private Function field(ByVal psAI As String) As String
        Return If(bSpec, dicField(psAI), "")
    End Function

    Private Function parse(ByVal psCode As String) As Boolean
        If psCode Is Nothing OrElse Not psCode.StartsWith("01") Then Return False
        Dim i As Integer = 0
        While i < psCode.Length
            If psCode(i) = GS Then
                i += 1
                Continue While
            End If
            Dim sAI As String = psCode.Substring(i, Math.Min(3, psCode.Length - i))
            If Not dicLayout.ContainsKey(sAI) Then sAI = sAI.Substring(0, Math.Min(2, sAI.Length))
            If Not dicLayout.ContainsKey(sAI) OrElse dicField.ContainsKey(sAI) Then Return False
            i += sAI.Length
            Dim iLength As Integer = dicLayout(sAI)
            Dim sData As String
            If iLength > 0 Then
                If psCode.Length - i < iLength Then Return False
                sData = psCode.Substring(i, iLength)
                If Not sData.All(AddressOf Char.IsDigit) Then Return False
            Else
                Dim iEnd As Integer = psCode.IndexOf(GS, i)
                sData = psCode.Substring(i, If(iEnd < 0, psCode.Length, iEnd) - i)
                If sData = "" OrElse sData.Length > -iLength Then Return False
            End If
            dicField(sAI) = sData
            i += sData.Length
        End While
        If dicField.Count <> dicLayout.Count Then Return False

        Dim iYear As Integer = 2000 + CInt(dicField("17").Substring(0, 2))
        Dim iMonth As Integer = CInt(dicField("17").Substring(2, 2))
        Dim iDay As Integer = CInt(dicField("17").Substring(4, 2))
        If iMonth < 1 OrElse iMonth > 12 OrElse iDay > Date.DaysInMonth(iYear, iMonth) Then Return False
        dtExpiry = New Date(iYear, iMonth, If(iDay = 0, Date.DaysInMonth(iYear, iMonth), iDay))

        Return Double.TryParse(dicField("91"), NumberStyles.Float, CultureInfo.InvariantCulture, dWeight) AndAlso
               Double.TryParse(dicField("92"), NumberStyles.Float, CultureInfo.InvariantCulture, dRatio)
    End Function

End Class
