''' <summary>
''' Property lists in memory, string arrays and Name=Value texts.
''' </summary>
Public Class ListTests

    ''' <summary>
    ''' Builds PropertyIDs 10, 20 and 30 with key types MainProperty, ProductLevel and Computer.
    ''' Each entry has its own number, text and date, so a getter reading the wrong field would
    ''' fail.
    ''' </summary>
    Private Shared Function SampleList() As List(Of ProgramProperty_Data)
        Dim list As New List(Of ProgramProperty_Data)
        AddProgramPropertyData(list, 10, PropertyKeyType.MainProperty, 1, "Main", 5, "five", #1/2/2020#)
        AddProgramPropertyData(list, 20, PropertyKeyType.ProductLevel, 4, "Level", 6, "six", #3/4/2021#)
        AddProgramPropertyData(list, 30, PropertyKeyType.Computer, 7, "Computer", 8, "eight", #5/6/2022#)
        Return list
    End Function

    <Fact>
    Public Sub AddStoresKeyTypeIDFromOne()
        Dim list = SampleList()
        ' The three key types are stored as KeyTypeID 1, 2 and 3.
        Assert.Equal({1, 2, 3}, list.Select(Function(d) d.KeyTypeID))
        Assert.Equal(4, list(1).KeyID)
        Assert.Equal("Level", list(1).PropertyName)
        Assert.Equal(6, list(1).PropertyValue)
    End Sub

    <Fact>
    Public Sub SetChangesFirstEntryOrAppends()
        Dim list = SampleList()
        ' Appends a second entry with PropertyID 20 at index 3. Set must change only the first
        ' match, at index 1, leaving index 3's value of 1.
        AddProgramPropertyData(list, 20, PropertyKeyType.ProductLevel, 9, "Level", 1, "one", Date.MinValue)
        SetProgramPropertyData(list, 20, 99, "changed", #7/8/2023#)
        Assert.Equal(99, list(1).PropertyValue)
        Assert.Equal("changed", list(1).PropertyTextValue)
        Assert.Equal(#7/8/2023#, list(1).PropertyDateValue)
        Assert.Equal(1, list(3).PropertyValue)

        ' An unknown PropertyID makes Set append a new entry with KeyID 0 and an empty name,
        ' carrying only the given values.
        SetProgramPropertyData(list, 40, 7, "new", #9/10/2024#)
        Assert.Equal(5, list.Count)
        Assert.Equal(40, list(4).PropertyID)
        Assert.Equal(0, list(4).KeyID)
        Assert.Equal("", list(4).PropertyName)
        Assert.Equal(7, GetProgramPropertyValue(list, 40, 0))
    End Sub

    <Fact>
    Public Sub GettersReadListOrDefault()
        Dim list = SampleList()
        ' Known IDs return the stored field. ID 99 returns the given default, except the name
        ' getter, which takes no default and gives "".
        Assert.Equal(8, GetProgramPropertyValue(list, 30, -1))
        Assert.Equal("six", GetProgramPropertyTextValue(list, 20, "none"))
        Assert.Equal("Main", GetProgramPropertyName(list, 10))
        Assert.Equal(#5/6/2022#, GetProgramPropertyDateValue(list, 30, Date.MinValue))

        Assert.Equal(-1, GetProgramPropertyValue(list, 99, -1))
        Assert.Equal("none", GetProgramPropertyTextValue(list, 99, "none"))
        Assert.Equal("", GetProgramPropertyName(list, 99))
        Assert.Equal(#1/1/2000#, GetProgramPropertyDateValue(list, 99, #1/1/2000#))
    End Sub

    <Fact>
    Public Sub CopyLeavesOriginalUnchanged()
        Dim original = SampleList()
        ' The copy must hold separate entries: changing ID 10 in the copy leaves the original's 5
        ' and "five".
        Dim copy = CopyProgramProperty(original)
        Assert.Equal(3, copy.Count)
        Assert.Equal("Computer", copy(2).PropertyName)
        SetProgramPropertyData(copy, 10, 50, "copy", Date.MaxValue)
        Assert.Equal(50, GetProgramPropertyValue(copy, 10, 0))
        Assert.Equal(5, GetProgramPropertyValue(original, 10, 0))
        Assert.Equal("five", GetProgramPropertyTextValue(original, 10, ""))
    End Sub

    <Fact>
    Public Sub ArrayPositionOrDefault()
        ' An index past the end gives the default, and so does a non-numeric item for the number
        ' getter.
        Dim settings As String() = {"Shop", "12", "abc"}
        Assert.Equal("abc", GetPropertyTextValueFromArray(settings, 2, "none"))
        Assert.Equal("none", GetPropertyTextValueFromArray(settings, 3, "none"))
        Assert.Equal(12, GetPropertyValueFromArray(settings, 1, -1))
        Assert.Equal(-1, GetPropertyValueFromArray(settings, 2, -1))
        Assert.Equal(-1, GetPropertyValueFromArray(settings, 3, -1))
    End Sub

    <Fact>
    Public Sub PropertyTextValueOrDefault()
        ' Returns the part between the first "=" and any following "=". Text without "=" comes
        ' back whole, while an empty part gives the default. The number form also gives the
        ' default when that part is not numeric.
        Assert.Equal("5", GetTextValueFromPropertyText("Rate=5", "none"))
        Assert.Equal("Rate", GetTextValueFromPropertyText("Rate", "none"))
        Assert.Equal("none", GetTextValueFromPropertyText("Rate=", "none"))
        Assert.Equal("b", GetTextValueFromPropertyText("a=b=c", "none"))
        Assert.Equal(5, GetValueFromPropertyText("Rate=5", -1))
        Assert.Equal(-1, GetValueFromPropertyText("Rate=five", -1))
    End Sub

End Class
