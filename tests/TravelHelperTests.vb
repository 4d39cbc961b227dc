' The members that need no database, called through ITravelUtilities on a new TravelHelper as the
' report engine calls them.
Public Class TravelHelperTests
    ''' <summary>
    ''' None of these members reads the database, so no StandIn fixture is needed.
    ''' </summary>
    Private ReadOnly Helper As ITravelUtilities = New TravelHelper()

    <Fact>
    Public Sub FreeFieldGivesTheNthSlashField()
        ' Fields are counted from 1: A/B/C split on slashes, field 2 is B.
        Assert.Equal("B", Helper.FreeField("A/B/C", 2))
    End Sub

    <Theory>
    <InlineData("A/B/C", 4, "")>
    <InlineData("A/B/C", 0, "")>
    <InlineData("A//C", 2, "")>
    <InlineData("A/B/C", 3, "C")>
    Public Sub FreeFieldOutsideTheFieldsOrOnAnEmptyOne(ByVal Text As String, ByVal Number As Integer, ByVal Expected As String)
        ' Number 4 lies past the three fields and 0 before the first, and A//C has an empty second
        ' field; all three give "".
        Assert.Equal(Expected, Helper.FreeField(Text, Number))
    End Sub

    <Fact>
    Public Sub ParseSplitsOnAMultiCharacterDelimiter()
        ' The whole "::" is the delimiter, so a::b::c has the fields a, b and c.
        Assert.Equal("b", Helper.Parse("a::b::c", "::", 2))
    End Sub

    <Theory>
    <InlineData("123", 5, "00123")>
    <InlineData("123456", 4, "3456")>
    Public Sub ZleadPadsOrKeepsTheRightmostCharacters(ByVal Text As String, ByVal Length As Integer, ByVal Expected As String)
        ' "123" padded to 5 gets two leading zeros; "123456" cut to 4 keeps its rightmost four
        ' characters, 3456.
        Assert.Equal(Expected, Helper.Zlead(Text, Length))
    End Sub

    <Fact>
    Public Sub PcaseCapitalizesEachWord()
        Assert.Equal("New York", Helper.Pcase("NEW YORK"))
    End Sub

    <Fact>
    Public Sub MileageOfOneDegreeOfLatitude()
        ' The last argument is the number of decimal places compared, so only 69.17 has to match.
        Assert.Equal(69.17, Helper.Mileage(0, 0, 0, "N", 0, 0, 0, "W", 1, 0, 0, "N", 0, 0, 0, "W"), 2)
    End Sub

    <Fact>
    Public Sub MileageCountsSouthAgainstNorthAndIsZeroForOnePoint()
        ' S counts opposite to N, so 0°30' N and 1°30' S lie two degrees apart, not one; the same
        ' point twice must give zero to six places.
        Assert.Equal(138.33, Helper.Mileage(0, 30, 0, "N", 10, 0, 0, "W", 1, 30, 0, "S", 10, 0, 0, "W"), 2)
        Assert.Equal(0.0, Helper.Mileage(40, 38, 23, "N", 73, 46, 44, "W", 40, 38, 23, "N", 73, 46, 44, "W"), 6)
    End Sub

    <Theory>
    <InlineData("1234567890123456", 4, "xxxxxxxxxxxx3456")>
    <InlineData("AB1234567890123456", 4, "ABxxxxxxxxxxxx3456")>
    Public Sub MaskCreditCardKeepsTheLastDigitsAndALetterPrefix(ByVal Card As String, ByVal Digits As Integer, ByVal Expected As String)
        ' Of 16 digits the last 4 stay and 12 become x; a leading AB stays unmasked.
        Assert.Equal(Expected, Helper.MaskCreditCard(Card, Digits))
    End Sub

    <Theory>
    <InlineData(1234567, "un millon doscientos treinta y cuatro mil quinientos sesenta y siete")>
    <InlineData(150000, "ciento cincuenta mil")>
    <InlineData(1000, "mil")>
    <InlineData(105, "ciento cinco")>
    <InlineData(16, "dieciseis")>
    <InlineData(21, "veintiuno")>
    <InlineData(21000, "veintiun mil")>
    <InlineData(1234.56, "mil doscientos treinta y cuatro")>
    <InlineData(22500000, "veintidos millones quinientos mil")>
    <InlineData(106000000, "ciento seis millones")>
    <InlineData(203000000, "doscientos tres millones")>
    <InlineData(203000000000R, "doscientos tres mil millones")>
    <InlineData(100000010000R, "cien mil millones diez mil")>
    <InlineData(800000000000R, "ochocientos mil millones")>
    <InlineData(4000000000000R, "cuatro billones")>
    Public Sub ToWordsSpWritesTheWholePartInSpanish(ByVal Amount As Double, ByVal Expected As String)
        ' The cases cover Spanish forms that change with context: veintiuno alone but veintiun
        ' before mil, cien alone but ciento before more, mil millones for thousands of millions
        ' and billones for millions of millions; 1234.56 shows the fraction is dropped.
        Assert.Equal(Expected, Helper.ToWordsSp(Amount))
    End Sub

    <Fact>
    Public Sub ReportCodes()
        ' Assert.Equal compares the arrays element by element, so each expected number belongs to
        ' the member in the same place in the second list.
        Assert.Equal({1, 2, 3, 5, 6, 0, 1, 2, 3, 0, 1, 2, 0, 1, 2, 3, 4, 0, 1, 2, 0, 1, 2, 3, 0, 1, 2, 3, 5, 6, 10, 11, 12, 13, 14, 15, 16, 17, 18, 30},
                     {Helper.SALE, Helper.VOID, Helper.REFUND, Helper.ADJUSTMENT, Helper.DEBITMEMO,
                      Helper.CASH, Helper.PaymentCreditCard, Helper.PaymentCx, Helper.PaymentAtm, Helper.ARCSALE, Helper.VENDORSALE, Helper.VOUCHER,
                      Helper.OPEN, Helper.PAID, Helper.CANCELLED, Helper.NOSHOW, Helper.NOCOMM, Helper.DAILY, Helper.WEEKLY, Helper.MONTHLY,
                      Helper.CLIENT, Helper.PASSENGER, Helper.VENDOR, Helper.AGENT, Helper.LEISURE, Helper.CORPORATE, Helper.GOVERNMENT, Helper.GROUP,
                      Helper.INSIDE, Helper.OUTSIDE, Helper.ProductAir, Helper.ProductCar, Helper.HOTEL, Helper.CRUISE, Helper.TOUR, Helper.RAIL,
                      Helper.INSURANCE, Helper.ProductFee, Helper.TRANSPORTATION, Helper.OTHER})
    End Sub
End Class
