''' <summary>
''' Example: loads the front program's properties and prints them.
''' Usage: dotnet run --project example -- "connection string" productLevel computerId
''' </summary>
Module Program

    ''' <summary>
    ''' Needs three arguments in order: connection string, product level and computer ID. CInt
    ''' throws if the second or third is not a number, and a missing argument fails on the array
    ''' index.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim productLevel As Integer = CInt(args(1))
        Dim computerID As Integer = CInt(args(2))
        Using conn As New MySqlConnection(args(0))
            conn.Open()
            Dim dbUtil As New CDBUtil
            ' Product level and computer ID decide which KeyID row is taken for properties keyed
            ' by level or computer, as DatabaseTests shows.
            Dim properties = ListProgramPropertyIntoList(dbUtil, conn, PropertyProgramType.pRoMiSeFront, productLevel, computerID)
            For Each aData In properties
                Console.WriteLine("{0} {1}: value {2}, text '{3}', date {4}", aData.PropertyID, aData.PropertyName,
                                  aData.PropertyValue, aData.PropertyTextValue, aData.PropertyDateValue)
            Next
            If properties.Count > 0 Then
                Dim first = properties(0)
                ' Reads the first property twice: from the loaded list and straight from the
                ' database, passing 1 as the first key plus the row's own KeyID and PropertyID.
                ' This lets the two results be compared, with "" returned when nothing matches.
                Console.WriteLine("Property {0} from the list: {1}", first.PropertyID, GetProgramPropertyTextValue(properties, first.PropertyID, ""))
                Console.WriteLine("Property {0} from the database: {1}", first.PropertyID,
                                  GetProgramPropertyTextValueInDB(dbUtil, conn, 1, first.KeyID, first.PropertyID, ""))
            End If
        End Using
    End Sub

End Module
