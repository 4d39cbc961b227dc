Imports System.Runtime.InteropServices

''' <summary>
''' The fixed GUID and dual interface type let COM clients bind either early through the vtable or
''' late through IDispatch. Vtable-bound clients depend on the member order and signatures here, so
''' reordering, inserting or changing members breaks them unless the GUID changes too.
''' </summary>
<Guid("6E78FE2A-BD8E-47EE-B9A7-4FBE3CE48E4D"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisible(True)>
Public Interface ITravelUtilities
    ''' <summary>
    ''' Every parameter is passed by value, including those without ByVal, since that is the Visual
    ''' Basic default, so no call can change a COM caller's variables.
    ''' </summary>
    Function FreeField(ByVal FreeFieldString As String, ByVal FreeFieldNumber As Integer) As String
    Function Parse(ByVal InputString As String, Delimiter As String, Occurrence As Integer) As String
    Function Zlead(str As String, Length As Integer) As String
    Function Pcase(str As String) As String
    ''' <summary>
    ''' The two points arrive as two runs of eight arguments in the same order, so a caller that
    ''' swaps a minute with a second, or the two direction strings, gets a different Double without
    ''' any error.
    ''' </summary>
    Function Mileage(LatDeg1 As Integer, LatMin1 As Integer, LatSec1 As Integer, LatDir1 As String,
                     LonDeg1 As Integer, LonMin1 As Integer, LonSec1 As Integer, LonDir1 As String,
                     LatDeg2 As Integer, LatMin2 As Integer, LatSec2 As Integer, LatDir2 As String,
                     LonDeg2 As Integer, LonMin2 As Integer, LonSec2 As Integer, LonDir2 As String) As Double
    Function ConnectionInfo() As String
    Function CityPairs(ID As Double) As String
    Function IfCityPairs(SegmentTable As String, ID As Double) As String
    Function Classes(ID As Double) As String
    Function AirportCityName(CityCode As String) As String
    Function RailCityName(CityCode As String) As String
    Function MaskCreditCard(CardNumber As String, LastDigits As Integer) As String
    Function ToWordsSp(num As Double) As String
    Function Translate(ID As Double, DefaultText As String) As String


    ''' <summary>
    ''' From here down each member takes no arguments and returns an Integer. This gives COM
    ''' clients, which cannot read .NET constants, a named way to get each value, and the values
    ''' themselves are set by the implementing class.
    ''' </summary>
    Function SALE() As Integer
    Function VOID() As Integer

    Function REFUND() As Integer
    Function ADJUSTMENT() As Integer
    Function DEBITMEMO() As Integer

    Function CASH() As Integer
    Function PaymentCreditCard() As Integer
    Function PaymentCx() As Integer
    Function PaymentAtm() As Integer
    Function ARCSALE() As Integer
    Function VENDORSALE() As Integer


    Function VOUCHER() As Integer

    Function OPEN() As Integer
    Function PAID() As Integer
    Function CANCELLED() As Integer
    Function NOSHOW() As Integer
    Function NOCOMM() As Integer

    Function DAILY() As Integer
    Function WEEKLY() As Integer
    Function MONTHLY() As Integer

    Function CLIENT() As Integer
    Function PASSENGER() As Integer
    Function VENDOR() As Integer
    Function AGENT() As Integer

    Function LEISURE() As Integer
    Function CORPORATE() As Integer
    Function GOVERNMENT() As Integer
    Function GROUP() As Integer

    Function INSIDE() As Integer
    Function OUTSIDE() As Integer

    Function ProductAir() As Integer
    Function ProductCar() As Integer
    Function HOTEL() As Integer
    Function CRUISE() As Integer
    Function TOUR() As Integer
    Function RAIL() As Integer
    Function INSURANCE() As Integer

    Function ProductFee() As Integer
    Function TRANSPORTATION() As Integer
    Function OTHER() As Integer

End Interface
