Imports Xunit

''' <summary>
''' The data behind the animal mover and the paddock density map.
''' </summary>
Public Class AnimalDataTests

    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so every Fact gets its own db from
    ''' NewDb and its own Run suffix.
    ''' </summary>
    Private ReadOnly db As dbInteraction = NewDb()
    ''' <summary>
    ''' Every movement and withholding date here is an offset from this fixed day, so results don't
    ''' depend on when the tests run.
    ''' </summary>
    Private ReadOnly MoveDay As Date = #3/10/2026#
    ' Tags and names of this run's own, so that a run does not see another's rows.
    Private ReadOnly Run As String = Guid.NewGuid.ToString("N").Substring(0, 8)

    ''' <summary>
    ''' Keeps the table's row order, so a caller that doesn't assert on order sorts the tags first,
    ''' as the filter check below does.
    ''' </summary>
    Private Shared Function Tags(ByVal dt As DataTable) As List(Of String)
        Return dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AnimalTag"))).ToList
    End Function

    ''' <summary>
    ''' Single throws unless the animal is listed exactly once for asAt. GUIDs are compared as text,
    ''' and the raw LocationGUID comes back, which is DBNull before any movement.
    ''' </summary>
    Private Function LocationOf(ByVal animal As Guid, ByVal asAt As Date) As Object
        Return db.Animals_GetAnimalsInLocation(asAt).Rows.Cast(Of DataRow).Single(Function(r) r("AnimalGUID").ToString = animal.ToString)("LocationGUID")
    End Function

    <Fact>
    Public Sub AnimalsNarrowedByFilterAndWorksheet()
        Dim a As Guid = AddAnimal("FLT-1" & Run)
        Dim b As Guid = AddAnimal("FLT-2" & Run)
        AddAnimal("OTHER" & Run)
        ' FLT-2 goes on the worksheet as an 'A' row and FLT-1 as a 'P' row. Only FLT-2 is expected
        ' back, so only 'A' rows put an animal on a worksheet.
        Exec("INSERT INTO Shared_Worksheet VALUES (@p0, 'A', @p1)", "Sale " & Run, b)
        Exec("INSERT INTO Shared_Worksheet VALUES (@p0, 'P', @p1)", "Sale " & Run, a)

        Dim all As List(Of String) = Tags(db.Animals_GetAnimals("", ""))
        Dim filtered As List(Of String) = Tags(db.Animals_GetAnimals("AnimalTag LIKE 'FLT-%" & Run & "'", ""))
        Dim onWorksheet As List(Of String) = Tags(db.Animals_GetAnimals("", "Sale " & Run))
        ' This call expects nothing because filter and worksheet must both hold: FLT-1 passes the
        ' filter but is not an 'A' row of the worksheet.
        Dim both As List(Of String) = Tags(db.Animals_GetAnimals("AnimalTag = 'FLT-1" & Run & "'", "Sale " & Run))

        Assert.Contains("OTHER" & Run, all)
        Assert.Contains("FLT-1" & Run, all)
        Assert.Equal({"FLT-1" & Run, "FLT-2" & Run}, filtered.OrderBy(Function(t) t))
        Assert.Equal({"FLT-2" & Run}, onWorksheet)
        Assert.Empty(both)
    End Sub

    <Fact>
    Public Sub FiltersAndWorksheetsEndWithABlankEntry()
        Exec("INSERT INTO Setup_Filter_Header VALUES (@p0, @p1, 'A')", "Heifers " & Run, "AnimalTag LIKE 'H%'")
        ' The 'P' filter must not come back from GetFilters, which the test expects to list 'A'
        ' filters only.
        Exec("INSERT INTO Setup_Filter_Header VALUES (@p0, @p1, 'P')", "Paddocks " & Run, "1 = 1")
        Exec("INSERT INTO Shared_Worksheet VALUES (@p0, 'A', @p1)", "Weaners " & Run, AddAnimal("W" & Run))

        Dim filters As DataTable = db.GetFilters
        Dim worksheets As DataTable = db.GetWorksheets

        Dim heifers As DataRow = filters.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("FilterName")) = "Heifers " & Run)
        Assert.Equal("AnimalTag LIKE 'H%'", CStr(heifers("WhereClause")))
        Assert.DoesNotContain(filters.Rows.Cast(Of DataRow), Function(r) CStr(r("FilterName")) = "Paddocks " & Run)
        ' The blank entry is read from the last row, so it must stay last however many rows other
        ' runs have left.
        Assert.Equal("", CStr(filters.Rows(filters.Rows.Count - 1)("FilterName")))
        Assert.Equal("", CStr(filters.Rows(filters.Rows.Count - 1)("WhereClause")))
        Assert.Contains(worksheets.Rows.Cast(Of DataRow), Function(r) CStr(r("WorksheetName")) = "Weaners " & Run)
        Assert.Equal("", CStr(worksheets.Rows(worksheets.Rows.Count - 1)("WorksheetName")))
    End Sub

    <Fact>
    Public Sub MovementPlacesTheAnimalFromItsDate()
        Dim prop As Guid = AddProperty("Mover Farm")
        Dim north As Guid = AddLocation(prop, "North", "")
        Dim animal As Guid = AddAnimal("MOVE-1")

        ' The location is DBNull before the move and North from its day on.
        ' AnimalIsAlreadyInDestination reads the date given, so it is false the day before and
        ' true five days after.
        Assert.True(db.Animals_AddAnimalMovement(animal, north, MoveDay, "VD123", "Moved", Guid.NewGuid))

        Assert.Equal(DBNull.Value, LocationOf(animal, MoveDay.AddDays(-1)))
        Assert.Equal(north.ToString, LocationOf(animal, MoveDay).ToString)
        Assert.Equal("North", db.GetLocName(north))
        Assert.False(db.Animals_AnimalIsAlreadyInDestination(animal, north, MoveDay.AddDays(-1)))
        Assert.True(db.Animals_AnimalIsAlreadyInDestination(animal, north, MoveDay.AddDays(5)))
    End Sub

    <Fact>
    Public Sub LaterMoveOnTheSameDayWins()
        Dim prop As Guid = AddProperty("Two Moves Farm")
        Dim north As Guid = AddLocation(prop, "North", "")
        Dim south As Guid = AddLocation(prop, "South", "")
        Dim animal As Guid = AddAnimal("MOVE-2")

        ' Both moves fall on the same day, and the one added second is expected to decide where
        ' the animal is that day.
        db.Animals_AddAnimalMovement(animal, north, MoveDay, "", "", Guid.NewGuid)
        db.Animals_AddAnimalMovement(animal, south, MoveDay, "", "", Guid.NewGuid)

        Assert.Equal(south.ToString, LocationOf(animal, MoveDay).ToString)
        Assert.True(db.Animals_AnimalIsAlreadyInDestination(animal, south, MoveDay))
        Assert.False(db.Animals_AnimalIsAlreadyInDestination(animal, north, MoveDay))
    End Sub

    <Fact>
    Public Sub WithheldUpToAndOnItsFreeDate()
        Dim withheld As Guid = AddAnimal("QA-1")
        Dim free As Guid = AddAnimal("QA-2")
        ' With free dates 30 days before MoveDay and on MoveDay, the animal is withheld the day
        ' before and on MoveDay itself and free the day after, so the later date counts and is
        ' inclusive.
        Exec("INSERT INTO Animal_Withholding VALUES (@p0, @p1)", withheld, MoveDay.AddDays(-30))
        Exec("INSERT INTO Animal_Withholding VALUES (@p0, @p1)", withheld, MoveDay)

        Assert.True(db.Animals_AnimalisWithHeld(withheld, MoveDay.AddDays(-1)))
        Assert.True(db.Animals_AnimalisWithHeld(withheld, MoveDay))
        Assert.False(db.Animals_AnimalisWithHeld(withheld, MoveDay.AddDays(1)))
        Assert.False(db.Animals_AnimalisWithHeld(free, MoveDay))
    End Sub

    <Fact>
    Public Sub PopulationsCountEachLocation()
        Dim prop As Guid = AddProperty("Density Farm")
        Dim north As Guid = AddLocation(prop, "North", "")
        Dim south As Guid = AddLocation(prop, "South", "")
        Dim empty As Guid = AddLocation(prop, "Empty", "")
        ' D-4 moves the day after, so as at MoveDay North counts 2 and South counts 1. Empty still
        ' gets a row with 0, and three rows means only this property's locations are listed.
        db.Animals_AddAnimalMovement(AddAnimal("D-1"), north, MoveDay, "", "", Guid.NewGuid)
        db.Animals_AddAnimalMovement(AddAnimal("D-2"), north, MoveDay, "", "", Guid.NewGuid)
        db.Animals_AddAnimalMovement(AddAnimal("D-3"), south, MoveDay, "", "", Guid.NewGuid)
        db.Animals_AddAnimalMovement(AddAnimal("D-4"), south, MoveDay.AddDays(1), "", "", Guid.NewGuid)

        Dim counts As Dictionary(Of String, Integer) = db.GetPropertySitePopulations(prop, MoveDay).Rows.Cast(Of DataRow).ToDictionary(Function(r) r(0).ToString, Function(r) CInt(r(1)))

        Assert.Equal(3, counts.Count)
        Assert.Equal(2, counts(north.ToString))
        Assert.Equal(1, counts(south.ToString))
        Assert.Equal(0, counts(empty.ToString))
    End Sub

End Class
