CREATE TABLE Segments (SegmentID INTEGER PRIMARY KEY, InvoiceDetailID INTEGER, DepartureCityCode NVARCHAR(10), ArrivalCityCode NVARCHAR(10), ClassOfService NVARCHAR(10));
CREATE TABLE Cities (CityCode NVARCHAR(10), CityName NVARCHAR(100), CityType INTEGER);
