Imports System.IO

''' <summary>
''' Loading property lists from, and reading single properties straight out of, the MariaDB
''' server that PROGRAMPROPERTY_TEST_DB points at, with tables made from src/ProgramProperty.sql.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' Falls back to a local default server when the environment variable is unset.
    ''' </summary>
    Private ReadOnly connectionString As String = If(Environment.GetEnvironmentVariable("PROGRAMPROPERTY_TEST_DB"),
        "Server=localhost;Database=programproperty_test;Uid=programproperty;Pwd=programproperty")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own connection and freshly
    ''' rebuilt tables from the constructor.
    ''' </summary>
    Private ReadOnly conn As New MySqlConnection(connectionString)
    Private ReadOnly dbUtil As New CDBUtil

    Public Sub New()
        conn.Open()
        ' Drops both tables first so the script can create them from scratch on every run.
        Execute("DROP TABLE IF EXISTS ProgramProperty, ProgramPropertyValue")
        ' The script is read from the test output folder, so it must be copied beside the test
        ' assembly.
        Execute(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "ProgramProperty.sql")))
        ' Each row is: first key, PropertyID, KeyTypeID, name and a flag. Property 5, with flag 1,
        ' never appears in the loaded list. Property 6 belongs to first key 2 and property 7 to
        ' first key 3.
        Dim properties As Object()() = {
            New Object() {1, 1, 1, "Main", 0}, New Object() {1, 2, 2, "Level", 0},
            New Object() {1, 3, 3, "Computer", 0}, New Object() {1, 4, 1, DBNull.Value, 0},
            New Object() {1, 5, 1, "Deleted", 1}, New Object() {2, 6, 1, "Other program", 0},
            New Object() {3, 7, 1, "No value", 0}}
        For Each p In properties
            Execute("INSERT INTO ProgramProperty VALUES (@p0, @p1, @p2, @p3, @p4)", p)
        Next
        ' Each row is: first key, PropertyID, KeyID, number, text and date. Property 2 has KeyIDs
        ' 5 and 6, and property 3 has 9 and 1, so loading with level 5 and computer 9 must pick
        ' one row per property by key type. Property 7 has a NULL number.
        Dim values As Object()() = {
            New Object() {1, 1, 1, 11, "main", #1/2/2024 3:04:05 AM#}, New Object() {1, 1, 2, 12, "", DBNull.Value},
            New Object() {1, 2, 5, 25, "", DBNull.Value}, New Object() {1, 2, 6, 26, "", DBNull.Value},
            New Object() {1, 3, 9, 39, "", DBNull.Value}, New Object() {1, 3, 1, 31, "", DBNull.Value},
            New Object() {1, 4, 1, 41, DBNull.Value, DBNull.Value}, New Object() {1, 5, 1, 51, "", DBNull.Value},
            New Object() {2, 6, 1, 61, "", DBNull.Value}, New Object() {3, 7, 1, DBNull.Value, "", DBNull.Value}}
        For Each v In values
            Execute("INSERT INTO ProgramPropertyValue VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", v)
        Next
    End Sub

    Private Sub Execute(ByVal sql As String, ByVal ParamArray values As Object())
        Using cmd As New MySqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Only closes the connection. The tables stay until the next test's constructor drops them.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        conn.Close()
    End Sub

    <Fact>
    Public Sub LoadPicksKeyIDByKeyType()
        ' Level 5 and computer 9: property 2 (key type 2) takes KeyID 5 over 6, and property 3
        ' (key type 3) takes KeyID 9 over 1. Properties 1 and 4 (key type 1) keep KeyID 1.
        Dim list = ListProgramPropertyIntoList(dbUtil, conn, PropertyProgramType.pRoMiSeFront, 5, 9)
        Assert.Equal({1, 2, 3, 4}, list.Select(Function(d) d.PropertyID))
        Assert.Equal({1, 2, 3, 1}, list.Select(Function(d) d.KeyTypeID))
        Assert.Equal({1, 5, 9, 1}, list.Select(Function(d) d.KeyID))
        Assert.Equal({11, 25, 39, 41}, list.Select(Function(d) d.PropertyValue))
        Assert.Equal("Main", GetProgramPropertyName(list, 1))
        Assert.Equal("main", GetProgramPropertyTextValue(list, 1, "none"))
        Assert.Equal(#1/2/2024 3:04:05 AM#, GetProgramPropertyDateValue(list, 1, Date.MaxValue))
        ' Property 4 has a NULL name and text and no date. The list turns these into "" and
        ' Date.MinValue.
        Assert.Equal("", list(3).PropertyName)
        Assert.Equal("", list(3).PropertyTextValue)
        Assert.Equal(Date.MinValue, list(3).PropertyDateValue)
        ' The Inventory list holds property 7, whose NULL number loads as 0, so the -1 default is
        ' not used.
        Assert.Equal(0, GetProgramPropertyValue(ListProgramPropertyIntoList(dbUtil, conn, PropertyProgramType.Inventory, 5, 9), 7, -1))
    End Sub

    <Fact>
    Public Sub LoadGivesEmptyListWhenQueryFails()
        ' A missing database makes the query fail. The load must return an empty list rather than
        ' throw.
        Dim builder As New MySqlConnectionStringBuilder(connectionString)
        builder.Database = "no_such_database"
        Dim list = ListProgramPropertyIntoList(dbUtil, New MySqlConnection(builder.ConnectionString), PropertyProgramType.pRoMiSeFront, 5, 9)
        Assert.Empty(list)
    End Sub

    <Fact>
    Public Sub ReadInDBOrDefault()
        ' After conn come the first key, KeyID, PropertyID and default. The arguments (1, 5, 2)
        ' match the value row holding 25.
        Assert.Equal(25, GetProgramPropertyValueInDB(dbUtil, conn, 1, 5, 2, -1))
        Assert.Equal("main", GetProgramPropertyTextValueInDB(dbUtil, conn, 1, 1, 1, "none"))
        Assert.Equal(#1/2/2024 3:04:05 AM#, GetProgramPropertyDateValueInDB(dbUtil, conn, 1, 1, 1, Date.MaxValue))
        Assert.Equal(1, GetProgramPropertyValue(dbUtil, conn, 1, 1, 1).Rows.Count)
        ' Property 5 has a value row, yet no rows come back, matching its absence from the loaded
        ' list.
        Assert.Equal(0, GetProgramPropertyValue(dbUtil, conn, 1, 1, 5).Rows.Count)

        ' Property 2 has no row with KeyID 7, so each getter returns its default.
        Assert.Equal(-1, GetProgramPropertyValueInDB(dbUtil, conn, 1, 7, 2, -1))
        Assert.Equal("none", GetProgramPropertyTextValueInDB(dbUtil, conn, 1, 7, 2, "none"))
        Assert.Equal(Date.MaxValue, GetProgramPropertyDateValueInDB(dbUtil, conn, 1, 7, 2, Date.MaxValue))

        ' Here property 7's NULL number yields the default -1, unlike the list load, which gives
        ' 0. Property 4's NULL text and missing date likewise yield the defaults.
        Assert.Equal(-1, GetProgramPropertyValueInDB(dbUtil, conn, 3, 1, 7, -1))
        Assert.Equal("none", GetProgramPropertyTextValueInDB(dbUtil, conn, 1, 1, 4, "none"))
        Assert.Equal(Date.MaxValue, GetProgramPropertyDateValueInDB(dbUtil, conn, 1, 1, 4, Date.MaxValue))
    End Sub

End Class
