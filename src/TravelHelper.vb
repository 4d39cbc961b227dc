' Provides helpers for COM callers that mix plain text work with lookups in a SQL Server database.
' The string methods split delimited fields, pad with zeros, mask card numbers and spell amounts
' in Spanish. Mileage computes a great-circle distance. The query methods each open a connection
' of their own through Functions.OpenConnection and read the Segments, Cities or Translations
' table. The class keeps no fields, so calls share no state and can come in any order. Each query
' method catches its own exceptions: the route and class lookups return the exception message as
' their result, and the name and translation lookups fall back to their input.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' ClassInterfaceType.None generates no class interface, so COM clients see the members only
''' through ITravelUtilities. The fixed Guid keeps the class identifier the same from one build to
''' the next.
''' </summary>
<Guid("F90089B3-2078-49E2-845E-8AA3B1E9778D"),
       ClassInterface(ClassInterfaceType.None),
       ComVisible(True)> _
Public Class TravelHelper
    Implements ITravelUtilities
    ''' <summary>
    ''' Returns field number FreeFieldNumber, counting from 1, by cutting one slash-separated field
    ''' off the front on each pass; "A/B/C" with 2 gives "B" after two passes. A number past the
    ''' last field, zero or a negative number gives "". So does an empty or Nothing string, since
    ''' Nothing equals "" in a VB comparison, and so does an empty field between two slashes.
    ''' </summary>
    Public Function FreeField(ByVal FreeFieldString As String, ByVal FreeFieldNumber As Integer) As String Implements ITravelUtilities.FreeField
        Dim x As String = ""
        For i As Integer = 1 To FreeFieldNumber
            If FreeFieldString = "" Then
                x = "" : Exit For
            End If
            Dim Pos As Integer = InStr(FreeFieldString, "/")
            ' With no slash left, the rest of the string is the field. Pos is moved one past the
            ' end, so Mid then leaves an empty string for the next pass.
            If Pos = 0 Then Pos = FreeFieldString.Length + 1
            x = Left(FreeFieldString, Pos - 1)
            FreeFieldString = Mid(FreeFieldString, Pos + 1)
        Next
        Return x
    End Function
    ''' <summary>
    ''' Walks the string the same way as FreeField, but with any delimiter. The remainder skips
    ''' Delimiter.Length characters, so multi-character delimiters work: "LAX--JFK--ORD" with "--"
    ''' and 2 gives "JFK". Delimiter must not be Nothing, since its Length is read.
    ''' </summary>
    Public Function Parse(ByVal InputString As String, ByVal Delimiter As String, ByVal Occurrence As Integer) As String Implements ITravelUtilities.Parse
        Dim x As String = ""
        For i As Integer = 1 To Occurrence
            If InputString = "" Then
                x = "" : Exit For
            End If
            Dim Pos As Integer = InStr(InputString, Delimiter)
            If Pos = 0 Then Pos = InputString.Length + 1
            x = Left(InputString, Pos - 1)
            InputString = Mid(InputString, Pos + Delimiter.Length)
        Next
        Return x
    End Function
    ''' <summary>
    ''' Pads str with zeros on the left to exactly Length characters, or keeps only its rightmost
    ''' Length characters when it is longer. "123" with 5 gives "00123", and "123456" with 4 gives
    ''' "3456". str must not be Nothing.
    ''' </summary>
    Public Function Zlead(ByVal str As String, ByVal Length As Integer) As String Implements ITravelUtilities.Zlead
        Dim x As String = ""
        If str.Length > Length Then
            x = Right(str, Length)
        Else
            x = Right(StrDup(Length, "0") & str, Length)
        End If
        Return x
    End Function
    ''' <summary>
    ''' StrConv with ProperCase capitalises the first letter of each word and lowers the rest, so
    ''' "NEW YORK" becomes "New York".
    ''' </summary>
    Public Function Pcase(ByVal str As String) As String Implements ITravelUtilities.Pcase
        Return StrConv(str, VbStrConv.ProperCase)
    End Function
    ''' <summary>
    ''' Gives the distance in miles between two points, each given as degrees, minutes, seconds and
    ''' a direction letter, on a sphere of radius 3963 miles. The central angle comes from the
    ''' spherical law of cosines on the colatitudes and the longitude difference, followed by an
    ''' arccos, and is then multiplied by the radius.
    ''' </summary>
    Public Function Mileage(ByVal LatDeg1 As Integer, ByVal LatMin1 As Integer, ByVal LatSec1 As Integer, ByVal LatDir1 As String, ByVal LonDeg1 As Integer, ByVal LonMin1 As Integer, ByVal LonSec1 As Integer, ByVal LonDir1 As String, ByVal LatDeg2 As Integer, ByVal LatMin2 As Integer, ByVal LatSec2 As Integer, ByVal LatDir2 As String, ByVal LonDeg2 As Integer, ByVal LonMin2 As Integer, ByVal LonSec2 As Integer, ByVal LonDir2 As String) As Double Implements ITravelUtilities.Mileage
        Dim EarthRadiusMiles As Integer = 3963
        Dim pi As Double = 3.14159265358979
        Dim x As Double
        Try
            Dim Distance As Double
            ' Minutes and seconds are folded into decimal degrees: 40° 30' 36" gives 40 + 0.5 +
            ' 0.01 = 40.51.
            Dim lat1 As Double = LatDeg1 + (LatMin1 / 60.0) + (LatSec1 / 3600.0)
            Dim lon1 As Double = LonDeg1 + (LonMin1 / 60.0) + (LonSec1 / 3600.0)
            Dim lat2 As Double = LatDeg2 + (LatMin2 / 60.0) + (LatSec2 / 3600.0)
            Dim lon2 As Double = LonDeg2 + (LonMin2 / 60.0) + (LonSec2 / 3600.0)

            ' Only the letters "E" and "S" make a value negative, in either the latitude or the
            ' longitude field. "N", "W" or any other letter leaves it positive.
            If LatDir1 = "E" Or LatDir1 = "S" Then lat1 = -lat1
            If LonDir1 = "E" Or LonDir1 = "S" Then lon1 = -lon1
            If LatDir2 = "E" Or LatDir2 = "S" Then lat2 = -lat2
            If LonDir2 = "E" Or LonDir2 = "S" Then lon2 = -lon2

            ' Latitude becomes colatitude in radians, the angle from the pole, so the cosine
            ' formula below can use its sin and cos directly; the equator maps to pi/2.
            lat1 = (90 - lat1) * pi / 180
            lat2 = (90 - lat2) * pi / 180
            Dim theta As Double = (lon1 - lon2) * pi / 180
            x = Math.Cos(lat1) * Math.Cos(lat2) + Math.Sin(lat1) * Math.Sin(lat2) * Math.Cos(theta)
            ' Rounding can put x just above 1 for two equal points, where the square root below
            ' would be NaN; x is held at 1.
            If x > 1 Then x = 1
            ' Atan(-x / Sqrt(1 - x²)) + pi/2 equals arccos(x); 2 * Atan(1) is pi/2. For two equal
            ' points x is 1, the division gives negative infinity, Atan gives -pi/2, and the angle
            ' is 0. Worked example: two equator points 1° of longitude apart give x = cos(1°) ≈
            ' 0.99985 and an angle of about 0.017453 radians, so 3963 × 0.017453 ≈ 69.17 miles.
            x = Math.Atan(-x / Math.Sqrt(-x * x + 1)) + 2 * Math.Atan(1)
            Distance = EarthRadiusMiles * x

            Return Distance
        Catch ex As Exception
            ' An exception yields 0, the same value that two equal points give.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The server and the database that the library reads, as "Server=<server>;Database=<database>".
    ''' </summary>
    Public Function ConnectionInfo() As String Implements ITravelUtilities.ConnectionInfo
        Dim x As String = ""
        Try
            ' Functions.OpenConnection supplies the connection. Only its DataSource and Database
            ' properties are read, and no command is run.
            Dim cn As SqlConnection = Functions.OpenConnection()
            x = "Server=" & cn.DataSource & ";Database=" & cn.Database
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            ' On failure the exception message is returned as the result, so callers receive a
            ' string in both cases and must tell the two apart by content.
            x = ex.Message
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Builds the route of one invoice detail from its segments in SegmentID order. Arrival cities
    ''' are chained with "-", and when a segment does not depart from the previous arrival, "-***-"
    ''' marks the break before the new departure. Rows (LAX,JFK), (JFK,BOS), (ORD,LAX) give
    ''' "LAX-JFK-BOS-***-ORD-LAX". No rows give "", and a failure gives the exception message.
    ''' </summary>
    Public Function CityPairs(ByVal ID As Double) As String Implements ITravelUtilities.CityPairs
        Dim x As String = ""
        Dim cn As SqlConnection = Nothing
        Try
            cn = Functions.OpenConnection()
            Dim sQl As String = "SELECT DepartureCityCode,ArrivalCityCode FROM Segments WHERE InvoiceDetailID=" & ID & " ORDER BY SegmentID"
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sQl, cn)
            ' A CommandTimeout of 0 lets the query run without a time limit.
            da.SelectCommand.CommandTimeout = 0
            da.Fill(ds, "tbl")
            Dim dt As DataTable = ds.Tables("tbl")
            If dt.Rows.Count > 0 Then
                ' Seeding LastCity with the first departure means the first row never adds the
                ' break marker.
                Dim LastCity As String = dt.Rows(0)("DepartureCityCode").ToString
                x = LastCity
                For Each dr As DataRow In dt.Rows
                    If dr("DepartureCityCode").ToString <> LastCity Then x &= "-***-" & dr("DepartureCityCode").ToString
                    x &= "-" & dr("ArrivalCityCode").ToString
                    LastCity = dr("ArrivalCityCode").ToString
                Next
            End If

            dt.Dispose()
            da.Dispose()
            ds.Dispose()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            x = ex.Message
        Finally
            ' The Finally block disposes the connection on the error path as well. Disposing it a
            ' second time after the normal path has no further effect.
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Builds the same route string as CityPairs, but reads it from the table named by SegmentTable
    ''' instead of Segments. That table needs the same InvoiceDetailID, SegmentID, DepartureCityCode
    ''' and ArrivalCityCode columns.
    ''' </summary>
    Public Function IfCityPairs(ByVal SegmentTable As String, ByVal ID As Double) As String Implements ITravelUtilities.IfCityPairs
        Dim x As String = ""
        Dim cn As SqlConnection = Nothing
        Try
            ' The name is spliced into the SQL text, so it is limited to letters, digits,
            ' underscores, dots and square brackets, as in dbo.[Segments]. A Nothing or empty name
            ' fails the pattern, and the ArgumentException lands in the Catch, so the caller gets
            ' its message as the result.
            If Not Regex.IsMatch(If(SegmentTable, ""), "^[A-Za-z0-9_.\[\]]+$") Then Throw New ArgumentException("Invalid segment table name.")
            cn = Functions.OpenConnection()
            Dim sQl As String = "SELECT DepartureCityCode,ArrivalCityCode FROM " & SegmentTable & " WHERE InvoiceDetailID=" & ID & " ORDER BY SegmentID"
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sQl, cn)
            da.SelectCommand.CommandTimeout = 0
            da.Fill(ds, "tbl")
            Dim dt As DataTable = ds.Tables("tbl")
            If dt.Rows.Count > 0 Then
                Dim LastCity As String = dt.Rows(0)("DepartureCityCode").ToString
                x = LastCity
                For Each dr As DataRow In dt.Rows
                    If dr("DepartureCityCode").ToString <> LastCity Then x &= "-***-" & dr("DepartureCityCode").ToString
                    x &= "-" & dr("ArrivalCityCode").ToString
                    LastCity = dr("ArrivalCityCode").ToString
                Next
            End If

            dt.Dispose()
            da.Dispose()
            ds.Dispose()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            x = ex.Message
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Joins the ClassOfService value of each segment of one invoice detail, in SegmentID order,
    ''' with "-": rows Y, Y, J give "Y-Y-J". No rows give "", and a failure gives the exception
    ''' message.
    ''' </summary>
    Public Function Classes(ByVal ID As Double) As String Implements ITravelUtilities.Classes
        Dim x As String = ""
        Dim cn As SqlConnection = Nothing
        Try
            cn = Functions.OpenConnection()
            Dim sQl As String = "SELECT ClassOfService FROM Segments WHERE InvoiceDetailID=" & ID & " ORDER BY SegmentID"
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sQl, cn)
            da.SelectCommand.CommandTimeout = 0
            da.Fill(ds, "tbl")
            Dim dt As DataTable = ds.Tables("tbl")
            If dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    x &= dr("ClassOfService").ToString & "-"
                Next
            End If
            ' Each value is followed by a dash, so the last dash is cut. With no rows x is empty,
            ' Right returns "", and nothing is cut.
            If Right(x, 1) = "-" Then x = Left(x, x.Length - 1)
            dt.Dispose()
            da.Dispose()
            ds.Dispose()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
            x = ex.Message
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Looks up an airport city name (CityType 0) for a code and returns the CityName of the first
    ''' matching row. The code itself is the fallback both when nothing matches and on any failure,
    ''' since the Catch is empty. A Nothing code therefore comes back as Nothing when no row
    ''' matches.
    ''' </summary>
    Public Function AirportCityName(ByVal CityCode As String) As String Implements ITravelUtilities.AirportCityName
        Dim x As String = CityCode
        Dim cn As SqlConnection = Nothing
        Try
            cn = Functions.OpenConnection()
            Dim sQl As String = "SELECT CityName FROM Cities WHERE CityType=0 AND CityCode=@CityCode"
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sQl, cn)
            da.SelectCommand.CommandTimeout = 0
            ' If(CityCode, "") gives the parameter a string value even for Nothing, and the
            ' parameter keeps the code out of the SQL text.
            da.SelectCommand.Parameters.AddWithValue("@CityCode", If(CityCode, ""))
            da.Fill(ds, "tbl")
            Dim dt As DataTable = ds.Tables("tbl")
            If dt.Rows.Count > 0 Then
                x = dt.Rows(0)("CityName").ToString
            End If
            dt.Dispose()
            da.Dispose()
            ds.Dispose()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Does the same lookup as AirportCityName for rail cities (CityType 1), with the same fallback
    ''' to the code.
    ''' </summary>
    Public Function RailCityName(ByVal CityCode As String) As String Implements ITravelUtilities.RailCityName
        Dim x As String = CityCode
        Dim cn As SqlConnection = Nothing
        Try
            cn = Functions.OpenConnection()
            Dim sQl As String = "SELECT CityName FROM Cities WHERE CityType=1 AND CityCode=@CityCode"
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sQl, cn)
            da.SelectCommand.CommandTimeout = 0
            da.SelectCommand.Parameters.AddWithValue("@CityCode", If(CityCode, ""))
            da.Fill(ds, "tbl")
            Dim dt As DataTable = ds.Tables("tbl")
            If dt.Rows.Count > 0 Then
                x = dt.Rows(0)("CityName").ToString
            End If
            dt.Dispose()
            da.Dispose()
            ds.Dispose()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Builds a mask that is always 16 characters: 16 - LastDigits "x" characters followed by the
    ''' last LastDigits characters of CardNumber, whatever the card's own length. "4111111111111111"
    ''' with 4 gives twelve "x" then "1111". LastDigits above 16 makes the StrDup count negative,
    ''' which throws.
    ''' </summary>
    Public Function MaskCreditCard(ByVal CardNumber As String, ByVal LastDigits As Integer) As String Implements ITravelUtilities.MaskCreditCard
        Dim x As String = StrDup(16 - LastDigits, "x") & Right(CardNumber, LastDigits)
        ' When neither of the first two characters is a digit, those two characters are kept in
        ' front of the mask: "AB123456789012" with 4 gives "AB", then twelve "x", then "9012". For
        ' an empty CardNumber, InStr of an empty string returns 1, so no prefix is added.
        If InStr("1234567890", Left(CardNumber, 1)) = 0 And InStr("1234567890", Mid(CardNumber, 2, 1)) = 0 Then x = Left(CardNumber, 2) & x
        Return x
    End Function
    ''' <summary>
    ''' Writes the whole part of an amount as Spanish words. Fix drops the fraction, the sign is
    ''' dropped by Math.Abs, and zero gives an empty string. An exponent from CStr (1E+15 and up)
    ''' lands in a digit slot below and CInt throws on it. More than 13 digits loses the leading
    ''' ones to Right.
    ''' </summary>
    Public Function ToWordsSp(ByVal num As Double) As String Implements ITravelUtilities.ToWordsSp
        If Not IsNumeric(num) Then Return ""
        Dim NumberAsString As String = CStr(Math.Abs(Fix(num)))
        Dim words As String = ""
        ' numlen is the digit count before padding. It later chooses "mil" over "un mil" and gates
        ' the "to" of "ciento".
        Dim numlen As Integer = Len(NumberAsString)
        ' Padding to 13 digits gives every digit a fixed slot. Slot 13 holds units, 12 tens and 11
        ' hundreds; slots 10 to 8 hold the thousands group, 7 to 5 the millions group, 4 to 2 the
        ' thousands-of-millions group, and slot 1 the billones (10^12). For example, 1516 becomes
        ' 0000000001516, so ThousandNums is 1, Hnums 5, Tnums 1 and Onums 6.
        NumberAsString = Right(StrDup(13, "0") & NumberAsString, 13)
        Dim Onums As Integer = CInt(Mid(NumberAsString, 13, 1))
        Dim Tnums As Integer = CInt(Mid(NumberAsString, 12, 1))
        Dim Hnums As Integer = CInt(Mid(NumberAsString, 11, 1))
        Dim ThousandNums As Integer = CInt(Mid(NumberAsString, 10, 1))
        Dim Cnums As Integer = CInt(Mid(NumberAsString, 9, 1))
        Dim HundredThousandNums As Integer = CInt(Mid(NumberAsString, 8, 1))
        Dim Mnums As Integer = CInt(Mid(NumberAsString, 7, 1))
        Dim tmnums As Integer = CInt(Mid(NumberAsString, 6, 1))
        Dim hmnums As Integer = CInt(Mid(NumberAsString, 5, 1))
        Dim BBnums As Integer = CInt(Mid(NumberAsString, 4, 1))
        Dim BCnums As Integer = CInt(Mid(NumberAsString, 3, 1))
        Dim BDnums As Integer = CInt(Mid(NumberAsString, 2, 1))
        Dim BEnums As Integer = CInt(Mid(NumberAsString, 1, 1))

        ' Groups are spelled from the largest down, and each part is appended with a leading
        ' space. Within a group, the hundreds word adds the scale word ("mil millones", "millones"
        ' or "mil") only when its tens and units are both 0. Otherwise the tens or units branch
        ' adds it, so each group names its scale once.
        Select Case BEnums
            Case 1 : words = words & " un billón"
            Case 2 : words = words & " dos billones"
            Case 3 : words = words & " tres billones"
            Case 4 : words = words & " cuatro billones"
            Case 5 : words = words & " cinco billones"
            Case 6 : words = words & " seis billones"
            Case 7 : words = words & " siete billones"
            Case 8 : words = words & " ocho billones"
            Case 9 : words = words & " nueve billones"
        End Select
        Select Case BDnums
            ' "cien" becomes "ciento" when anything follows in the same group: 150,000,000,000
            ' gives "ciento cincuenta mil millones".
            Case 1 : words = words & " cien" & IIf(BCnums > 0 Or BBnums > 0, "to", " mil millones").ToString
            Case 2 : words = words & " doscientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 3 : words = words & " trescientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 4 : words = words & " cuatrocientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 5 : words = words & " quinientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 6 : words = words & " seiscientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 7 : words = words & " setecientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 8 : words = words & " ochocientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
            Case 9 : words = words & " novecientos" & IIf(BCnums > 0 Or BBnums > 0, "", " mil millones").ToString
        End Select
        ' With a tens digit of 1 and units 1 to 5, the whole teen word and the scale are written
        ' here, and the units digit is set to 0 so the units Select adds nothing. With units 6 to
        ' 9, only "dieci" is written and the units word follows. The final Replace then joins
        ' them, so "dieci siete mil millones" becomes "diecisiete mil millones".
        Select Case BCnums
            Case 1
                If BBnums = 0 Then words = words & " diez mil millones"
                If BBnums = 1 Then words = words & " once mil millones" : BBnums = 0
                If BBnums = 2 Then words = words & " doce mil millones" : BBnums = 0
                If BBnums = 3 Then words = words & " trece mil millones" : BBnums = 0
                If BBnums = 4 Then words = words & " catorce mil millones" : BBnums = 0
                If BBnums = 5 Then words = words & " quince mil millones" : BBnums = 0
                If BBnums > 5 Then words = words & " dieci"
            ' Tens 2 gives "veinti" before a units digit, and "veinte" plus the scale without one.
            ' Tens 3 to 9 give, for example, "treinta y " before a units digit, and the doubled
            ' space that follows is collapsed at the end.
            Case 2 : words = words & " veint" & IIf(BBnums > 0, "i", "e mil millones").ToString
            Case 3 : words = words & " treint" & IIf(BBnums > 0, "a y ", "a  mil millones").ToString
            Case 4 : words = words & " cuarent" & IIf(BBnums > 0, "a y ", "a mil millones").ToString
            Case 5 : words = words & " cincuent" & IIf(BBnums > 0, "a y ", "a mil millones").ToString
            Case 6 : words = words & " sesent" & IIf(BBnums > 0, "a y ", "a mil millones").ToString
            Case 7 : words = words & " setent" & IIf(BBnums > 0, "a y ", "a mil millones").ToString
            Case 8 : words = words & " ochent" & IIf(BBnums > 0, "a y ", "a mil millones").ToString
            Case 9 : words = words & " novent" & IIf(BBnums > 0, "a y ", "a mil millones").ToString
        End Select
        Select Case BBnums
            Case 1 : words = words & " mil millones"
            Case 2 : words = words & " dos mil millones"
            Case 3 : words = words & " tres mil millones"
            Case 4 : words = words & " cuatro mil millones"
            Case 5 : words = words & " cinco mil millones"
            Case 6 : words = words & " seis mil millones"
            Case 7 : words = words & " siete mil millones"
            Case 8 : words = words & " ocho mil millones"
            Case 9 : words = words & " nueve mil millones"
        End Select
        ' The millions group repeats the same pattern with "millones", and a units digit of 1
        ' gives "un millon".
        Select Case hmnums
            Case 1 : words = words & " cien" & IIf(tmnums > 0 Or Mnums > 0, "to", " millones").ToString
            Case 2 : words = words & " doscientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 3 : words = words & " trescientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 4 : words = words & " cuatrocientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 5 : words = words & " quinientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 6 : words = words & " seiscientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 7 : words = words & " setecientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 8 : words = words & " ochocientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
            Case 9 : words = words & " novecientos" & IIf(tmnums > 0 Or Mnums > 0, "", " millones").ToString
        End Select
        Select Case tmnums
            Case 1
                If Mnums = 0 Then words = words & " diez millones"
                If Mnums = 1 Then words = words & " once millones" : Mnums = 0
                If Mnums = 2 Then words = words & " doce millones" : Mnums = 0
                If Mnums = 3 Then words = words & " trece millones" : Mnums = 0
                If Mnums = 4 Then words = words & " catorce millones" : Mnums = 0
                If Mnums = 5 Then words = words & " quince millones" : Mnums = 0
                If Mnums > 5 Then words = words & " dieci"
            Case 2 : words = words & " veint" & IIf(Mnums > 0, "i", "e millones").ToString
            Case 3 : words = words & " treint" & IIf(Mnums > 0, "a y ", "a millones").ToString
            Case 4 : words = words & " cuarent" & IIf(Mnums > 0, "a y ", "a millones").ToString
            Case 5 : words = words & " cincuent" & IIf(Mnums > 0, "a y ", "a millones").ToString
            Case 6 : words = words & " sesent" & IIf(Mnums > 0, "a y ", "a millones").ToString
            Case 7 : words = words & " setent" & IIf(Mnums > 0, "a y ", "a millones").ToString
            Case 8 : words = words & " ochent" & IIf(Mnums > 0, "a y ", "a millones").ToString
            Case 9 : words = words & " novent" & IIf(Mnums > 0, "a y ", "a millones").ToString
        End Select
        Select Case Mnums
            Case 1 : words = words & " un millon"
            Case 2 : words = words & " dos millones"
            Case 3 : words = words & " tres millones"
            Case 4 : words = words & " cuatro millones"
            Case 5 : words = words & " cinco millones"
            Case 6 : words = words & " seis millones"
            Case 7 : words = words & " siete millones"
            Case 8 : words = words & " ocho millones"
            Case 9 : words = words & " nueve millones"
        End Select
        ' The thousands group follows the same pattern with "mil", except that its units words
        ' below carry no leading space.
        Select Case HundredThousandNums
            Case 1 : words = words & " cien" & IIf(Cnums > 0 Or ThousandNums > 0, "to", " mil").ToString
            Case 2 : words = words & " doscientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 3 : words = words & " trescientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 4 : words = words & " cuatrocientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 5 : words = words & " quinientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 6 : words = words & " seiscientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 7 : words = words & " setecientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 8 : words = words & " ochocientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
            Case 9 : words = words & " novecientos" & IIf(Cnums > 0 Or ThousandNums > 0, "", " mil").ToString
        End Select
        Select Case Cnums
            Case 1
                If ThousandNums = 0 Then words = words & " diez mil"
                If ThousandNums = 1 Then words = words & " once mil" : ThousandNums = 0
                If ThousandNums = 2 Then words = words & " doce mil" : ThousandNums = 0
                If ThousandNums = 3 Then words = words & " trece mil" : ThousandNums = 0
                If ThousandNums = 4 Then words = words & " catorce mil" : ThousandNums = 0
                If ThousandNums = 5 Then words = words & " quince mil" : ThousandNums = 0
                If ThousandNums > 5 Then words = words & " dieci"
            Case 2 : words = words & " veint" & IIf(ThousandNums > 0, "i", "e mil").ToString
            Case 3 : words = words & " treint" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
            Case 4 : words = words & " cuarent" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
            Case 5 : words = words & " cincuent" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
            Case 6 : words = words & " sesent" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
            Case 7 : words = words & " setent" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
            Case 8 : words = words & " ochent" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
            Case 9 : words = words & " novent" & IIf(ThousandNums > 0, "a y ", "a mil").ToString
        End Select
        ' Units words 2 to 9 of the thousands group start without a space, so one is added here.
        ' It is left out when words ends in "veinti" or "dieci", which must join directly as in
        ' "veintidos mil", or already ends in a space, as after "treinta y ".
        If ThousandNums > 1 And Right(words, 6) <> "veinti" And Right(words, 5) <> "dieci" And Right(words, 1) <> " " Then words = words & " "
        Select Case ThousandNums
            Case 1
                ' A lone leading thousand (numlen 4, so 1000 to 1999) is "mil", and 1516 reads
                ' "mil quinientos dieciseis". In a longer number it is "un mil": for 21,000 it
                ' follows "veinti", and the final Replace turns that into "veintiun mil".
                If numlen = 4 Then words = words & " mil" Else words = words & " un mil"
            Case 2 : words = words & "dos mil"
            Case 3 : words = words & "tres mil"
            Case 4 : words = words & "cuatro mil"
            Case 5 : words = words & "cinco mil"
            Case 6 : words = words & "seis mil"
            Case 7 : words = words & "siete mil"
            Case 8 : words = words & "ocho mil"
            Case 9 : words = words & "nueve mil"
        End Select
        Select Case Hnums
            Case 1 : words = words & " cien"
            Case 2 : words = words & " doscientos"
            Case 3 : words = words & " trescientos"
            Case 4 : words = words & " cuatrocientos"
            Case 5 : words = words & " quinientos"
            Case 6 : words = words & " seiscientos"
            Case 7 : words = words & " setecientos"
            Case 8 : words = words & " ochocientos"
            Case 9 : words = words & " novecientos"
        End Select
        ' A hundreds digit of 1 becomes "ciento" when the tens digit is set, as in 115, which
        ' gives "ciento quince".
        If Tnums > 0 And numlen > 2 And Hnums = 1 Then words = words & "to"
        Select Case Tnums
            Case 1
                If Onums = 0 Then words = words & " diez"
                If Onums = 1 Then words = words & " once" : Onums = 0
                If Onums = 2 Then words = words & " doce" : Onums = 0
                If Onums = 3 Then words = words & " trece" : Onums = 0
                If Onums = 4 Then words = words & " catorce" : Onums = 0
                If Onums = 5 Then words = words & " quince" : Onums = 0
                If Onums > 5 Then words = words & " dieci"
            Case 2 : words = words & " veint" & IIf(Onums > 0, "i", "e").ToString
            Case 3 : words = words & " treint" & IIf(Onums > 0, "a y", "a").ToString
            Case 4 : words = words & " cuarent" & IIf(Onums > 0, "a y", "a").ToString
            Case 5 : words = words & " cincuent" & IIf(Onums > 0, "a y", "a").ToString
            Case 6 : words = words & " sesent" & IIf(Onums > 0, "a y", "a").ToString
            Case 7 : words = words & " setent" & IIf(Onums > 0, "a y", "a").ToString
            Case 8 : words = words & " ochent" & IIf(Onums > 0, "a y", "a").ToString
            Case 9 : words = words & " novent" & IIf(Onums > 0, "a y", "a").ToString
        End Select
        ' With tens 0 and a units digit set, "cien" also becomes "ciento", as in 105, which gives
        ' "ciento cinco".
        If Onums > 0 And numlen > 1 And Hnums = 1 And Tnums = 0 Then words = words & "to"
        ' Units 1 is "uno" here, so 21 reads "veintiuno" once the final Replace joins it.
        Select Case Onums
            Case 1 : words = words & " uno"
            Case 2 : words = words & " dos"
            Case 3 : words = words & " tres"
            Case 4 : words = words & " cuatro"
            Case 5 : words = words & " cinco"
            Case 6 : words = words & " seis"
            Case 7 : words = words & " siete"
            Case 8 : words = words & " ocho"
            Case 9 : words = words & " nueve"
        End Select
        ' Every part is appended with a leading space, so the result is trimmed, doubled spaces
        ' are collapsed, and "dieci" and "veinti" are joined to the word that follows them.
        Return Replace(Replace(Replace(Trim(words), "  ", " "), "dieci ", "dieci"), "veinti ", "veinti")
    End Function
    ''' <summary>
    ''' Looks up the translated text for ID; with no row, or on any failure, DefaultText is returned.
    ''' </summary>
    Public Function Translate(ByVal ID As Double, ByVal DefaultText As String) As String Implements ITravelUtilities.Translate
        Dim x As String = DefaultText
        Dim cn As SqlConnection = Nothing
        Try
            cn = Functions.OpenConnection()
            Dim sQl As String = "SELECT Translation FROM Translations WHERE ID=@ID"
            Dim ds As New DataSet
            Dim da As New SqlDataAdapter(sQl, cn)
            da.SelectCommand.CommandTimeout = 0
            ' The ID is passed as a parameter, so the query text is the same for every call. If
            ' several rows match, only the first is used.
            da.SelectCommand.Parameters.AddWithValue("@ID", ID)
            da.Fill(ds, "tbl")
            Dim dt As DataTable = ds.Tables("tbl")
            If dt.Rows.Count > 0 Then
                x = dt.Rows(0)("Translation").ToString
            End If
            dt.Dispose()
            da.Dispose()
            ds.Dispose()
            cn.Close()
            cn.Dispose()
        Catch ex As Exception
        Finally
            If cn IsNot Nothing Then cn.Dispose()
        End Try
        Return x
    End Function
    ''' <summary>
    ''' The methods from here on return fixed integers. Values repeat across groups (SALE, PAID,
    ''' PASSENGER, CORPORATE, VENDORSALE and PaymentCreditCard all return 1), so a code only has
    ''' meaning within its own group. SALE to DEBITMEMO return 1, 2, 3, 5 and 6, and no method in
    ''' this group returns 4.
    ''' </summary>
    Public Function SALE() As Integer Implements ITravelUtilities.SALE
        Return 1
    End Function
    Public Function VOID() As Integer Implements ITravelUtilities.VOID
        Return 2
    End Function
    Public Function REFUND() As Integer Implements ITravelUtilities.REFUND
        Return 3
    End Function
    Public Function ADJUSTMENT() As Integer Implements ITravelUtilities.ADJUSTMENT
        Return 5
    End Function
    Public Function DEBITMEMO() As Integer Implements ITravelUtilities.DEBITMEMO
        Return 6
    End Function
    ''' <summary>
    ''' CASH is 0, and the card, Cx and Atm payment methods follow as 1, 2 and 3.
    ''' </summary>
    Public Function CASH() As Integer Implements ITravelUtilities.CASH
        Return 0
    End Function
    Public Function PaymentCreditCard() As Integer Implements ITravelUtilities.PaymentCreditCard
        Return 1
    End Function
    Public Function PaymentCx() As Integer Implements ITravelUtilities.PaymentCx
        Return 2
    End Function
    Public Function PaymentAtm() As Integer Implements ITravelUtilities.PaymentAtm
        Return 3
    End Function
    ''' <summary>
    ''' ARCSALE, VENDORSALE and VOUCHER take 0, 1 and 2.
    ''' </summary>
    Public Function ARCSALE() As Integer Implements ITravelUtilities.ARCSALE
        Return 0
    End Function
    Public Function VENDORSALE() As Integer Implements ITravelUtilities.VENDORSALE
        Return 1
    End Function
    Public Function VOUCHER() As Integer Implements ITravelUtilities.VOUCHER
        Return 2
    End Function
    ''' <summary>
    ''' OPEN to NOCOMM form a run from 0 to 4.
    ''' </summary>
    Public Function OPEN() As Integer Implements ITravelUtilities.OPEN
        Return 0
    End Function
    Public Function PAID() As Integer Implements ITravelUtilities.PAID
        Return 1
    End Function
    Public Function CANCELLED() As Integer Implements ITravelUtilities.CANCELLED
        Return 2
    End Function
    Public Function NOSHOW() As Integer Implements ITravelUtilities.NOSHOW
        Return 3
    End Function
    Public Function NOCOMM() As Integer Implements ITravelUtilities.NOCOMM
        Return 4
    End Function
    ''' <summary>
    ''' DAILY, WEEKLY and MONTHLY take 0, 1 and 2.
    ''' </summary>
    Public Function DAILY() As Integer Implements ITravelUtilities.DAILY
        Return 0
    End Function
    Public Function WEEKLY() As Integer Implements ITravelUtilities.WEEKLY
        Return 1
    End Function
    Public Function MONTHLY() As Integer Implements ITravelUtilities.MONTHLY
        Return 2
    End Function
    ''' <summary>
    ''' CLIENT to AGENT run from 0 to 3.
    ''' </summary>
    Public Function CLIENT() As Integer Implements ITravelUtilities.CLIENT
        Return 0
    End Function
    Public Function PASSENGER() As Integer Implements ITravelUtilities.PASSENGER
        Return 1
    End Function
    Public Function VENDOR() As Integer Implements ITravelUtilities.VENDOR
        Return 2
    End Function
    Public Function AGENT() As Integer Implements ITravelUtilities.AGENT
        Return 3
    End Function
    ''' <summary>
    ''' LEISURE to GROUP run from 0 to 3, and INSIDE and OUTSIDE continue at 5 and 6, so this group
    ''' returns no 4.
    ''' </summary>
    Public Function LEISURE() As Integer Implements ITravelUtilities.LEISURE
        Return 0
    End Function
    Public Function CORPORATE() As Integer Implements ITravelUtilities.CORPORATE
        Return 1
    End Function
    Public Function GOVERNMENT() As Integer Implements ITravelUtilities.GOVERNMENT
        Return 2
    End Function
    Public Function GROUP() As Integer Implements ITravelUtilities.GROUP
        Return 3
    End Function
    Public Function INSIDE() As Integer Implements ITravelUtilities.INSIDE
        Return 5
    End Function
    Public Function OUTSIDE() As Integer Implements ITravelUtilities.OUTSIDE
        Return 6
    End Function
    ''' <summary>
    ''' Product codes run without gaps from 10 (ProductAir) to 18 (TRANSPORTATION), and OTHER stands
    ''' apart at 30.
    ''' </summary>
    Public Function ProductAir() As Integer Implements ITravelUtilities.ProductAir
        Return 10
    End Function
    Public Function ProductCar() As Integer Implements ITravelUtilities.ProductCar
        Return 11
    End Function
    Public Function HOTEL() As Integer Implements ITravelUtilities.HOTEL
        Return 12
    End Function
    Public Function CRUISE() As Integer Implements ITravelUtilities.CRUISE
        Return 13
    End Function
    Public Function TOUR() As Integer Implements ITravelUtilities.TOUR
        Return 14
    End Function
    Public Function RAIL() As Integer Implements ITravelUtilities.RAIL
        Return 15
    End Function
    Public Function INSURANCE() As Integer Implements ITravelUtilities.INSURANCE
        Return 16
    End Function
    Public Function ProductFee() As Integer Implements ITravelUtilities.ProductFee
        Return 17
    End Function
    Public Function TRANSPORTATION() As Integer Implements ITravelUtilities.TRANSPORTATION
        Return 18
    End Function
    Public Function OTHER() As Integer Implements ITravelUtilities.OTHER
        Return 30
    End Function

End Class
