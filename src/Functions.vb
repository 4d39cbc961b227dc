Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Windows.Forms

Module Functions

    ''' <summary>
    ''' Key path opened under HKEY_CURRENT_USER, where OpenConnection reads the DSN name as well as
    ''' the login values.
    ''' </summary>
    Public Const REGENTRY = "Software\Contoso Software\ZalneRio"

    ''' <summary>
    ''' Builds a SQL Server connection string from either an ODBC DSN's registry entries or the
    ''' Settings table of a local jobs.mdb, then opens it. The caller gets an open connection and
    ''' must close it. Any failure, whether from the registry, the Access file or the server,
    ''' reaches the caller as an exception.
    ''' </summary>
    Public Function OpenConnection() As SqlConnection

        Dim sqlconstring As String
        Dim sqlcon As SqlConnection

        sqlcon = New SqlConnection
        Try

            Dim DSN As String
            Dim Server As String = ""
            Dim DatabaseName As String = ""
            Dim Integrated_Security As Boolean = False
            ' The SQL Server login when not integrated: the values UID (AppUser unless set) and PWD
            ' under REGENTRY.
            Dim uid As String = GetRegValue(RegistryHive.CurrentUser, REGENTRY, "UID", "AppUser")
            Dim pwd As String = GetRegValue(RegistryHive.CurrentUser, REGENTRY, "PWD", "")
            ' DSN Name from registry 
            DSN = GetRegValue(RegistryHive.CurrentUser, REGENTRY, "DSN", "")

            ' No DSN saved in the Registry
            If DSN = "" Then

                ' No DSN, trying to connect to local jobs.mdb 
                Dim dbfolder = Application.CommonAppDataPath
                Dim pos As Integer = InStr(dbfolder, Application.ProductVersion)
                If pos > 0 Then dbfolder = Left(dbfolder, pos - 1)
                Dim dbFile = dbfolder & "jobs.mdb"
                Using dbConnection As OleDb.OleDbConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & dbFile)
                    dbConnection.Open()
                    Dim dbCommand As OleDbCommand = New OleDbCommand("SELECT * FROM [Settings]", dbConnection)
                    Dim dbReader As OleDbDataReader = dbCommand.ExecuteReader()
                    ' Only the first Settings row is used, and an empty table leaves Server and
                    ' DatabaseName as empty strings.
                    If dbReader.Read() Then
                        Server = dbReader.Item("Server").ToString
                        DatabaseName = dbReader.Item("Database").ToString
                    End If
                    dbReader.Close()
                    dbCommand.Dispose()
                    dbConnection.Close()
                    dbConnection.Dispose()
                End Using

            Else ' Found DSN Name in Registry 
                ' The machine-wide DSN entry under HKEY_LOCAL_MACHINE is tried first.
                Server = GetRegValue(RegistryHive.LocalMachine, "Software\odbc\odbc.ini\" & DSN, "Server", "")
                DatabaseName = GetRegValue(RegistryHive.LocalMachine, "Software\odbc\odbc.ini\" & DSN, "Database", "")
                ' Only the exact text "Yes" turns on integrated security, and a missing value
                ' reads as "No".
                Integrated_Security = GetRegValue(RegistryHive.LocalMachine, "Software\odbc\odbc.ini\" & DSN, "Trusted_Connection", "No") = "Yes"
                ' A machine entry without a Database value counts as absent, and all three
                ' settings are then reread from the per-user DSN entry instead.
                If DatabaseName = "" Then
                    Server = GetRegValue(RegistryHive.CurrentUser, "Software\odbc\odbc.ini\" & DSN, "Server", "")
                    DatabaseName = GetRegValue(RegistryHive.CurrentUser, "Software\odbc\odbc.ini\" & DSN, "Database", "")
                    Integrated_Security = GetRegValue(RegistryHive.CurrentUser, "Software\odbc\odbc.ini\" & DSN, "Trusted_Connection", "No") = "Yes"
                End If
            End If ' DSN = ""
            sqlconstring = ""
            ' With SSPI the uid and pwd read earlier are left out. The local jobs.mdb path never
            ' sets this flag, so it always uses the SQL Server login.
            If (Integrated_Security = True) Then
                sqlconstring = "Server=" & Server & ";Database=" & DatabaseName & ";Integrated Security=SSPI"
            Else
                sqlconstring = "server=" & Server & ";uid=" & uid & ";pwd=" & pwd & ";database=" & DatabaseName
            End If

            sqlcon.ConnectionString = sqlconstring
            sqlcon.Open()

        Catch ex As Exception
            ' The caller gets the real cause, not an unopened connection.
            Throw
        End Try
        Return sqlcon

    End Function

    ''' <summary>
    ''' Returns the value's text, or DefaultValue when the key or value is missing. A missing value
    ''' makes GetValue return Nothing, whose ToString throws, and the catch leaves the default in
    ''' place.
    ''' </summary>
    Function GetRegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, ByVal DefaultValue As String) As String

        Dim KeyClass, SubKey As RegistryKey

        GetRegValue = DefaultValue ' Set string function result to be DefaultValue

        ' Any hive not listed falls back to HKEY_LOCAL_MACHINE.
        Select Case Hive

            Case RegistryHive.ClassesRoot
                KeyClass = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                KeyClass = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                KeyClass = Registry.CurrentUser
            Case RegistryHive.LocalMachine
                KeyClass = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                KeyClass = Registry.PerformanceData
            Case RegistryHive.Users
                KeyClass = Registry.Users
            Case Else
                KeyClass = Registry.LocalMachine

        End Select

        Try

            SubKey = KeyClass.OpenSubKey(Key)
            If Not (SubKey Is Nothing) Then
                GetRegValue = SubKey.GetValue(ValueName).ToString()
            End If
        Catch ex As Exception
            ' Value not found or Key not found
            ' Do Nothing
        Finally
            ' SubKey is closed whether the read succeeded or threw.
            If Not (SubKey Is Nothing) Then SubKey.Close()
        End Try

    End Function

End Module
