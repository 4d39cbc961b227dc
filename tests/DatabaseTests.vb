' Starts the SQL Server stand-in of stubs/ on a new database with src/schema.sql, and points the
' DSN that the library reads at it for the tests' run.
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' Names the registry key whose DSN value says which ODBC data source the library opens; the
    ''' constructor points it at the test source and Dispose puts the earlier value back.
    ''' </summary>
    Private Const DsnKey As String = "Software\Contoso Software\ZalneRio"
    Private ReadOnly OldDsn As Object = Registry.CurrentUser.CreateSubKey(DsnKey).GetValue("DSN")
    Public ReadOnly Server As String

    Public Sub New()
        Server = "127.0.0.1," & TdsStub.Start(0, Path.GetTempFileName(), {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")})
        Dim odbc As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\odbc\odbc.ini\CRUFLtTests")
        odbc.SetValue("Server", Server)
        odbc.SetValue("Database", "jobs")
        Registry.CurrentUser.CreateSubKey(DsnKey).SetValue("DSN", "CRUFLtTests")
    End Sub

    ' Writes rows through SqlClient, as a client of the stand-in.
    Public Sub Execute(ByVal Sql As String)
        Using cn As New SqlConnection("server=" & Server & ";uid=test;pwd=test;database=jobs"), cmd As New SqlCommand(Sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If OldDsn Is Nothing Then Registry.CurrentUser.OpenSubKey(DsnKey, True).DeleteValue("DSN") Else Registry.CurrentUser.OpenSubKey(DsnKey, True).SetValue("DSN", OldDsn)
    End Sub
End Class

' The members that read the database, through ITravelUtilities on a new TravelHelper, each on its
' own invoice or city codes.
Public Class DatabaseTests
    Implements IClassFixture(Of StandIn)

    ''' <summary>
    ''' xUnit makes a new instance for each test, so Helper is new each time, while the StandIn
    ''' fixture and its database are shared by every test in the class.
    ''' </summary>
    Private ReadOnly Helper As ITravelUtilities = New TravelHelper()
    Private ReadOnly Database As StandIn

    Public Sub New(ByVal Database As StandIn)
        Me.Database = Database
    End Sub

    <Fact>
    Public Sub CityPairsJoinsTheRouting()
        ' Each test writes rows under its own invoice number or city codes, because rows from
        ' other tests stay in the shared database and xUnit sets no order between tests.
        Database.Execute("INSERT INTO Segments VALUES (11, 1, 'AAA', 'BBB', 'Y'), (12, 1, 'BBB', 'CCC', 'Y')")
        Assert.Equal("AAA-BBB-CCC", Helper.CityPairs(1))
    End Sub

    <Fact>
    Public Sub CityPairsMarksAGapAndStartsAtTheFirstDeparture()
        ' Rows go in out of id order; the expected text follows ids 21, 22, 23, and CCC then DDD,
        ' where an arrival differs from the next departure, puts *** between them.
        Database.Execute("INSERT INTO Segments VALUES (23, 2, 'DDD', 'CCC', 'C'), (21, 2, 'AAA', 'BBB', 'Y'), (22, 2, 'BBB', 'CCC', 'Y')")
        Assert.Equal("AAA-BBB-CCC-***-DDD-CCC", Helper.CityPairs(2))
        ' Invoice 999 has no rows, which gives an empty string.
        Assert.Equal("", Helper.CityPairs(999))
    End Sub

    <Fact>
    Public Sub IfCityPairsReadsTheNamedTable()
        Database.Execute("INSERT INTO Segments VALUES (31, 3, 'MAD', 'BCN', 'Y'), (32, 3, 'LIS', 'MAD', 'Y')")
        Assert.Equal("MAD-BCN-***-LIS-MAD", Helper.IfCityPairs("Segments", 3))
    End Sub

    <Theory>
    <InlineData("Segments; DROP TABLE Cities")>
    <InlineData("")>
    <InlineData(Nothing)>
    Public Sub IfCityPairsRefusesABadTableName(ByVal Table As String)
        Assert.Equal("Invalid segment table name.", Helper.IfCityPairs(Table, 3))
    End Sub

    <Fact>
    Public Sub ClassesJoinsTheClassesWithAnEmptySlotForNull()
        Database.Execute("INSERT INTO Segments VALUES (41, 4, 'AAA', 'BBB', 'Y'), (42, 4, 'BBB', 'CCC', NULL), (43, 4, 'CCC', 'DDD', 'C')")
        ' The NULL class of segment 42 becomes an empty field between dashes: Y, "", C give Y--C.
        Assert.Equal("Y--C", Helper.Classes(4))
    End Sub

    <Fact>
    Public Sub AirportCityNameTakesCityTypeZero()
        Database.Execute("INSERT INTO Cities VALUES ('LON', 'London St Pancras', 1), ('LON', 'London', 0)")
        Assert.Equal("London", Helper.AirportCityName("LON"))
    End Sub

    <Fact>
    Public Sub RailCityNameTakesCityTypeOne()
        Database.Execute("INSERT INTO Cities VALUES ('ROM', 'Rome', 0), ('ROM', 'Roma Termini', 1)")
        Assert.Equal("Roma Termini", Helper.RailCityName("ROM"))
    End Sub

    <Fact>
    Public Sub AnUnknownCityCodeComesBackUnchanged()
        Database.Execute("INSERT INTO Cities VALUES ('PAR', 'Paris Nord', 1)")
        ' PAR has only a type-1 row, so the airport lookup finds nothing and returns the code
        ' itself.
        Assert.Equal("PAR", Helper.AirportCityName("PAR"))
        Assert.Equal("XYZ", Helper.RailCityName("XYZ"))
    End Sub

    <Fact>
    Public Sub ConnectionInfoNamesTheServerAndDatabaseOfTheDsn()
        Assert.Equal("Server=" & Database.Server & ";Database=jobs", Helper.ConnectionInfo())
        ' A login that fails (integrated security has no Kerberos here) gives the error, not the names.
        Dim odbc As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\odbc\odbc.ini\CRUFLtTests")
        ' This value is added to the shared DSN, so Finally has to remove it or later tests would
        ' log in the same way.
        odbc.SetValue("Trusted_Connection", "Yes")
        Try
            Assert.DoesNotContain("Server=", Helper.ConnectionInfo())
        Finally
            odbc.DeleteValue("Trusted_Connection")
        End Try
    End Sub

    <Fact>
    Public Sub TranslateGivesTheStoredTextOrTheDefault()
        Database.Execute("INSERT INTO Translations VALUES (7, 'Salida')")
        Assert.Equal("Salida", Helper.Translate(7, "Departure"))
        ' Number 8 has no row, so the default text comes back.
        Assert.Equal("Arrival", Helper.Translate(8, "Arrival"))
    End Sub
End Class
