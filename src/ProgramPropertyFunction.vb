' Loads program configuration properties from the ProgramProperty and ProgramPropertyValue tables
' into an in-memory list of ProgramProperty_Data records. It also provides helpers that read,
' update and copy that list. ListProgramPropertyIntoList runs one query that merges a program's
' main, product-level and per-computer values. Callers then look values up by property ID through
' the Get functions, which fall back to a supplied default. SetProgramPropertyData changes a
' loaded record in place or appends a new one. The InDB functions skip the list and read a single
' value straight from the database through GetProgramPropertyValue, and the remaining helpers
' parse values out of "name=value" text or string arrays.
Imports System.Data
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Public Class ProgramPropertyFunction
    ''' <summary>
    ''' Each member is turned into the database ProgramTypeID by ListProgramPropertyIntoList, one
    ''' higher than its enum value, so pRoMiSeFront (0) becomes 1 and ManageAndMaintenanceData (6)
    ''' becomes 7.
    ''' </summary>
    Enum PropertyProgramType
        pRoMiSeFront = 0
        BackOffice = 1
        Inventory = 2
        FullTaxAndUtility = 3
        SpaReservation = 4
        OrderChecker = 5
        ManageAndMaintenanceData = 6
    End Enum
    ''' <summary>
    ''' AddProgramPropertyData maps these to KeyTypeID 1, 2 and 3. In the load query, KeyTypeID 2
    ''' rows are matched by product level, KeyTypeID 3 rows by computer ID, and all other rows by
    ''' KeyID 1.
    ''' </summary>
    Enum PropertyKeyType
        MainProperty = 0
        ProductLevel = 1
        Computer = 2

    End Enum

    ''' <summary>
    ''' Holds one property value row; its fields are public and are changed in place by
    ''' SetProgramPropertyData, so every holder of a reference sees the change.
    ''' </summary>
    Class ProgramProperty_Data

        ''Create 2010-04-30
        Public PropertyID As Integer
        ''' <summary>
        ''' Stores the database key type ID (1, 2 or 3), not the PropertyKeyType enum value.
        ''' </summary>
        Public KeyTypeID As Integer
        Public KeyID As Integer
        Public PropertyName As String
        Public PropertyValue As Integer
        Public PropertyTextValue As String
        Public PropertyDateValue As Date
        ''' <summary>
        ''' Factory that fills each field from its argument; loading, adding and copying all build
        ''' records through it.
        ''' </summary>
        Public Shared Function InsertPropertyData(ByVal propertyID As Integer, ByVal keyTypeID As Integer, ByVal keyID As Integer, _
            ByVal propertyName As String, ByVal propertyValue As Integer, ByVal propertyTextValue As String, ByVal propertyDateValue As Date) As ProgramProperty_Data
            Dim aProgramPropertyData As New ProgramProperty_Data
            aProgramPropertyData.PropertyID = propertyID
            aProgramPropertyData.KeyTypeID = keyTypeID
            aProgramPropertyData.KeyID = keyID
            aProgramPropertyData.PropertyName = propertyName
            aProgramPropertyData.PropertyValue = propertyValue
            aProgramPropertyData.PropertyTextValue = propertyTextValue
            aProgramPropertyData.PropertyDateValue = propertyDateValue
            Return aProgramPropertyData

        End Function

    End Class
    ''' <summary>
    ''' Appends without checking for an existing entry with the same property ID, so duplicates are
    ''' possible and lookups will only see the first. The return value is always 0.
    ''' </summary>
    Public Shared Function AddProgramPropertyData(ByRef propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal keyType As PropertyKeyType, ByVal keyID As Integer, ByVal propertyName As String, ByVal propertyValue As Integer, ByVal textValue As String, ByVal dateValue As Date) As Integer
        Dim keyTypeID As Integer
        ' A keyType outside the three cases leaves keyTypeID at its default of 0.
        Select Case keyType
            Case PropertyKeyType.MainProperty
                keyTypeID = 1
            Case PropertyKeyType.ProductLevel
                keyTypeID = 2
            Case PropertyKeyType.Computer
                keyTypeID = 3
        End Select
        propertyList.Add(ProgramProperty_Data.InsertPropertyData(propertyID, keyTypeID, keyID, propertyName, propertyValue, textValue, dateValue))
        Return 0
    End Function
    ''' <summary>
    ''' Updates the first record whose PropertyID matches; if none matches, it appends a new
    ''' product-level entry with KeyID 0 and an empty name. There is no Return statement, so the
    ''' caller gets the Integer default 0.
    ''' </summary>
    Public Shared Function SetProgramPropertyData(ByRef propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, _
        ByVal setPropertyValue As Integer, ByVal setTextValue As String, ByVal setDateValue As Date) As Integer


        Dim found As Boolean = False
        For Each aData As ProgramProperty_Data In propertyList
            If aData.PropertyID = propertyID Then
                ''Found

                aData.PropertyValue = setPropertyValue
                aData.PropertyTextValue = setTextValue
                aData.PropertyDateValue = setDateValue

                found = True
                ' Stopping at the first match leaves any later duplicate with the same ID
                ' unchanged.
                Exit For
            End If

        Next
        ' For example, setting property 12 on a list without ID 12 adds a record with KeyTypeID 2,
        ' KeyID 0 and PropertyName "".
        If found = False Then
            ''Add New one
            ProgramPropertyFunction.AddProgramPropertyData(propertyList, propertyID, PropertyKeyType.ProductLevel, 0, "", setPropertyValue, setTextValue, setDateValue)
        End If


    End Function

    ''' <summary>
    ''' Builds a UNION of three SELECTs, one per key type, so that each property is read with the
    ''' key that applies to it: global, the given product level, or the given computer. Each result
    ''' row becomes one record in a new list.
    ''' </summary>
    Public Shared Function ListProgramPropertyIntoList(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal forProgram As PropertyProgramType, ByVal productLevelID As Integer, ByVal comID As Integer) As List(Of ProgramProperty_Data)

        Dim strSql As String

        Dim programTypeID As Integer
        Dim propertyTextValueCheck As String
        Dim propertyNameCheck As String
        Dim propertyDateValueCheck As Date


        Dim resultList As New List(Of ProgramProperty_Data)



        ' A forProgram value outside the enum leaves programTypeID at 0, which selects no rows.
        Select Case forProgram
            Case PropertyProgramType.pRoMiSeFront
                programTypeID = 1
            Case PropertyProgramType.BackOffice
                programTypeID = 2
            Case PropertyProgramType.Inventory
                programTypeID = 3
            Case PropertyProgramType.FullTaxAndUtility
                programTypeID = 4
            Case PropertyProgramType.SpaReservation
                programTypeID = 5
            Case PropertyProgramType.OrderChecker
                programTypeID = 6
            Case PropertyProgramType.ManageAndMaintenanceData
                programTypeID = 7

        End Select

        ' Global part: every key type other than 2 and 3, limited to value rows stored under KeyID
        ' 1. Deleted definitions are excluded in all three parts.
        strSql = "Select pp.KeyTypeID, pp.PropertyName, ppv.* From ProgramPropertyValue ppv, ProgramProperty pp Where pp.ProgramTypeID = " & programTypeID & " " & _
                    "AND pp.KeyTypeID NOT IN (2,3) AND " & _
                    " pp.ProgramTypeID = ppv.ProgramTypeID AND " & _
                    "pp.PropertyID = ppv.PropertyID AND pp.Deleted = 0 AND " & _
                    " ppv.KeyID = 1  UNION "

        ' Product-level part: KeyTypeID 2 rows whose value KeyID equals productLevelID.
        strSql = strSql & _
                    "Select pp.KeyTypeID, pp.PropertyName, ppv.* From ProgramPropertyValue ppv, ProgramProperty pp Where pp.ProgramTypeID = " & programTypeID & " " & _
                    "AND pp.KeyTypeID = 2 AND " & _
                    " pp.ProgramTypeID = ppv.ProgramTypeID AND " & _
                    "pp.PropertyID = ppv.PropertyID AND pp.Deleted = 0 AND " & _
                    " ppv.KeyID = " & productLevelID & " UNION "
        ' Computer part: KeyTypeID 3 rows whose value KeyID equals comID. The closing Order by
        ' applies to the whole union, so the list comes back sorted by PropertyID.
        strSql = strSql & _
                   "Select pp.KeyTypeID, pp.PropertyName, ppv.* From ProgramPropertyValue ppv, ProgramProperty pp Where pp.ProgramTypeID = " & programTypeID & " " & _
                    "AND pp.KeyTypeID = 3 AND " & _
                    " pp.ProgramTypeID = ppv.ProgramTypeID AND " & _
                    "pp.PropertyID = ppv.PropertyID AND pp.Deleted = 0 AND " & _
                    " ppv.KeyID = " & comID & _
                    " Order by PropertyID "

        Dim aTable As DataTable

        ' Any query failure is replaced by an empty table, so the method returns an empty list and
        ' later Get calls fall back to their defaults.
        Try
            aTable = dbUtil.List(strSql, objCnn)
        Catch ex As Exception
            aTable = New DataTable
        End Try

        resultList.Clear()
        Dim index As Integer
        For index = 0 To aTable.Rows.Count - 1

            ' A NULL text value becomes "", so GetProgramPropertyTextValue returns "" for that
            ' property rather than its default.
            If Not IsDBNull(aTable.Rows(index).Item("PropertyTextValue")) Then
                propertyTextValueCheck = CStr(aTable.Rows(index).Item("PropertyTextValue"))
            Else
                propertyTextValueCheck = ""
            End If

            If Not IsDBNull(aTable.Rows(index).Item("PropertyName")) Then
                propertyNameCheck = CStr(aTable.Rows(index).Item("PropertyName"))
            Else
                propertyNameCheck = ""
            End If

            ' A NULL or unconvertible date becomes Nothing, which for a Date is DateTime.MinValue
            ' (midnight, 1 January of year 1).
            Try
                If Not IsDBNull(aTable.Rows(index).Item("PropertyDateValue")) Then
                    propertyDateValueCheck = CDate(aTable.Rows(index).Item("PropertyDateValue"))
                Else
                    propertyDateValueCheck = Nothing
                End If
            Catch ex As Exception
                propertyDateValueCheck = Nothing
            End Try


            ' A NULL PropertyValue becomes 0. PropertyID, KeyTypeID and KeyID are converted with
            ' CInt without a NULL check, so a NULL in those columns would throw here.
            resultList.Add(ProgramProperty_Data.InsertPropertyData(CInt(aTable.Rows(index).Item("PropertyID")), _
                                                          CInt(aTable.Rows(index).Item("KeyTypeID")), _
                                                          CInt(aTable.Rows(index).Item("KeyID")), _
                                                          propertyNameCheck, _
                                                          If(IsDBNull(aTable.Rows(index).Item("PropertyValue")), 0, CInt(aTable.Rows(index).Item("PropertyValue"))), _
                                                          propertyTextValueCheck, _
                                                          propertyDateValueCheck))


        Next
        Return resultList
    End Function
    ''' <summary>
    ''' Performs a linear search and returns the first match. The default is used only when the ID
    ''' is absent, so a stored 0 comes back as 0, not as defaultValue.
    ''' </summary>
    Public Shared Function GetProgramPropertyValue(ByVal propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal defaultValue As Integer) As Integer
        For Each aData As ProgramProperty_Data In propertyList
            If aData.PropertyID = propertyID Then
                Return aData.PropertyValue
            End If

        Next
        Return defaultValue
    End Function
    ''' <summary>
    ''' A matching record returns its stored text even when that text is "" (the loader turns NULL
    ''' into "").
    ''' </summary>
    Public Shared Function GetProgramPropertyTextValue(ByVal propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal defaultValue As String) As String


        For Each aData As ProgramProperty_Data In propertyList
            If aData.PropertyID = propertyID Then
                Return aData.PropertyTextValue
            End If

        Next
        Return defaultValue

    End Function
    ''' <summary>
    ''' Returns "" both for an absent ID and for a stored empty name, so the two cases cannot be
    ''' told apart.
    ''' </summary>
    Public Shared Function GetProgramPropertyName(ByVal propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer) As String
        For Each aData As ProgramProperty_Data In propertyList
            If aData.PropertyID = propertyID Then
                Return aData.PropertyName
            End If

        Next
        Return ""

    End Function
    ''' <summary>
    ''' A record loaded with a NULL or bad date holds DateTime.MinValue, and that value is returned
    ''' instead of defaultValue.
    ''' </summary>
    Public Shared Function GetProgramPropertyDateValue(ByVal propertyList As List(Of ProgramProperty_Data), ByVal propertyID As Integer, ByVal defaultValue As Date) As Date


        For Each aData As ProgramProperty_Data In propertyList
            If aData.PropertyID = propertyID Then

                Return aData.PropertyDateValue

            End If

        Next
        Return defaultValue

    End Function
    ''' <summary>
    ''' Builds new record objects, so SetProgramPropertyData on the copy does not change records in
    ''' the original list. Strings and Dates are shared, but neither can be changed in place.
    ''' </summary>
    Public Shared Function CopyProgramProperty(ByVal originalProgramPropertyList As List(Of ProgramProperty_Data)) As List(Of ProgramProperty_Data)
        Dim resultList As New List(Of ProgramProperty_Data)

        For Each aData As ProgramProperty_Data In originalProgramPropertyList
            resultList.Add(ProgramProperty_Data.InsertPropertyData(aData.PropertyID, aData.KeyTypeID, aData.KeyID, aData.PropertyName, aData.PropertyValue, aData.PropertyTextValue, aData.PropertyDateValue))
        Next
        Return resultList
    End Function
    ''' <summary>
    ''' The position is zero-based. With a three-element array, position 2 passes the check (3 &gt;=
    ''' 3) and returns the last element, while position 3 returns defaultValue.
    ''' </summary>
    Public Shared Function GetPropertyTextValueFromArray(ByVal strProperty As String(), ByVal position As Integer, ByVal defaultValue As String) As String
        If strProperty.Length >= position + 1 Then
            Return strProperty(position)
        Else
            Return defaultValue
        End If
    End Function
    ''' <summary>
    ''' Empty or non-numeric text gives the default. IsNumeric also accepts decimals, which CInt
    ''' rounds, so "12.7" gives 13.
    ''' </summary>
    Public Shared Function GetPropertyValueFromArray(ByVal strProperty As String(), ByVal position As Integer, ByVal defaultValue As Integer) As Integer
        Dim strValue As String = GetPropertyTextValueFromArray(strProperty, position, "")
        If strValue = "" Then
            Return defaultValue
        ElseIf IsNumeric(strValue) = True Then
            Return CInt(strValue)
        Else
            Return defaultValue
        End If

    End Function
    ''' <summary>
    ''' Takes the text after the first "=". For example, "Tax=7" gives "7", plain "7" is returned
    ''' whole, "A=B=C" gives only "B", and "Tax=" gives defaultValue.
    ''' </summary>
    Public Shared Function GetTextValueFromPropertyText(ByVal propertyText As String, ByVal defaultValue As String) As String

        Dim strValue As String = ""
        Dim strItems As String() = Split(propertyText, "=")
        If strItems.Length <= 1 Then
            strValue = propertyText
        Else
            strValue = strItems(1)
        End If
        If strValue = "" Then
            strValue = defaultValue

        End If
        Return strValue
    End Function
    ''' <summary>
    ''' Goes through GetTextValueFromPropertyText, then converts the result. For example, "Rate=15"
    ''' gives 15, while "Rate=x" or "Rate=" gives defaultValue.
    ''' </summary>
    Public Shared Function GetValueFromPropertyText(ByVal propertyText As String, ByVal defaultValue As Integer) As Integer

        Dim strValue As String = GetTextValueFromPropertyText(propertyText, "")
        If strValue = "" Then
            Return defaultValue
        ElseIf IsNumeric(strValue) = True Then
            Return CInt(strValue)
        Else
            Return defaultValue
        End If

    End Function

    ''' <summary>
    ''' Only the first returned row is read; no rows or a NULL PropertyValue gives defaultValue.
    ''' </summary>
    Public Shared Function GetProgramPropertyValueInDB(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal programTypeID As Integer, ByVal keyID As Integer, ByVal propertyID As Integer, ByVal defaultValue As Integer) As Integer
        Dim aTable As DataTable = GetProgramPropertyValue(dbUtil, conn, programTypeID, keyID, propertyID)
        If aTable.Rows.Count = 0 Then
            Return defaultValue
        Else
            If IsDBNull(aTable.Rows(0).Item("PropertyValue")) Then
                Return defaultValue
            Else
                Return CInt(aTable.Rows(0).Item("PropertyValue"))
            End If
        End If
    End Function

    ''' <summary>
    ''' Behaves like GetProgramPropertyValueInDB but for the text column; a NULL text gives the
    ''' default here, unlike the "" produced by the list loader.
    ''' </summary>
    Public Shared Function GetProgramPropertyTextValueInDB(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal programTypeID As Integer, ByVal keyID As Integer, ByVal propertyID As Integer, ByVal defaultTextValue As String) As String
        Dim aTable As DataTable = GetProgramPropertyValue(dbUtil, conn, programTypeID, keyID, propertyID)
        If aTable.Rows.Count = 0 Then
            Return defaultTextValue
        Else
            If IsDBNull(aTable.Rows(0).Item("PropertyTextValue")) Then
                Return defaultTextValue
            Else
                Return CStr(aTable.Rows(0).Item("PropertyTextValue"))
            End If
        End If
    End Function

    ''' <summary>
    ''' A value that is non-NULL but not recognised by IsDate also yields the default, so CDate is
    ''' reached only when it can convert.
    ''' </summary>
    Public Shared Function GetProgramPropertyDateValueInDB(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal programTypeID As Integer, ByVal keyID As Integer, ByVal propertyID As Integer, ByVal defaultDateValue As Date) As Date
        Dim aTable As DataTable = GetProgramPropertyValue(dbUtil, conn, programTypeID, keyID, propertyID)
        If aTable.Rows.Count = 0 Then
            Return defaultDateValue
        Else
            If IsDBNull(aTable.Rows(0).Item("PropertyDateValue")) Then
                Return defaultDateValue
            ElseIf IsDate(aTable.Rows(0).Item("PropertyDateValue")) = True Then
                Return CDate(aTable.Rows(0).Item("PropertyDateValue"))
            Else
                Return defaultDateValue
            End If


        End If
    End Function
    ''' <summary>
    ''' Joins the definition and value tables for one program, property and key, skipping deleted
    ''' definitions. Nothing here catches exceptions from dbUtil.List, so a failure reaches the
    ''' calling InDB function, unlike in ListProgramPropertyIntoList.
    ''' </summary>
    Public Shared Function GetProgramPropertyValue(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal programTypeID As Integer, ByVal keyID As Integer, ByVal propertyID As Integer) As DataTable
        Dim strSql As String
        strSql = "Select pv.* From ProgramProperty pp, ProgramPropertyValue pv Where pp.ProgramTypeID = " & programTypeID & " AND pp.PropertyID = " & propertyID & " AND " & _
                " pp.ProgramTypeID = pv.ProgramTypeID AND pp.PropertyID = pv.PropertyID AND pv.KeyID = " & keyID & " AND pp.Deleted = 0 "
        Return dbUtil.List(strSql, objCnn)

    End Function

End Class
