Imports Xunit

''' <summary>
''' The data behind the map editor and the paddock selector.
''' </summary>
Public Class MapDataTests

    Private ReadOnly db As dbInteraction = NewDb()

    ''' <summary>
    ''' Builds one polygon for each location GUID passed, in the same order. Polygon i is a 90 by 90
    ''' square shifted 100·i along X, and its label anchor is (30+i, 40+i), so each polygon can be
    ''' told apart after loading. The map also gets a fixed property outline and exactly one point
    ''' of interest.
    ''' </summary>
    Private Function NewMap(ByVal propertyGUID As Guid, ByVal ParamArray locations() As Guid) As dbInteraction.PropertyMap
        Dim map As New dbInteraction.PropertyMap
        map.PropertyGUID = propertyGUID
        map.MapGUID = Guid.NewGuid
        map.MapFileName = "C:\Maps\farm.png"
        map.MapEstArea = 250.5
        map.MapPixelArea = 40000
        map.AreaUnits = "Hectares"
        map.MapPropertyPoly = Points(0, 0, 200, 0, 200, 200, 0, 200)
        ' Passing no locations gives ReDim to -1, which leaves an empty polygon array rather than
        ' Nothing.
        ReDim map.MapPolies(locations.Length - 1)
        For i As Integer = 0 To locations.Length - 1
            map.MapPolies(i).MapGUID = map.MapGUID
            map.MapPolies(i).PolyGUID = Guid.NewGuid
            map.MapPolies(i).PaddockRef = locations(i)
            map.MapPolies(i).LabelAnchorX = 30 + i
            map.MapPolies(i).LabelAnchorY = 40 + i
            map.MapPolies(i).ColourGroup = "#FFFF0000"
            ' For i = 1 the points are 100,0 190,0 190,90 100,90, which is the string the South
            ' polygon is checked against after loading.
            map.MapPolies(i).PolyPoints = Points(100 * i, 0, 100 * i + 90, 0, 100 * i + 90, 90, 100 * i, 90)
        Next
        ReDim map.MapPOIs(0)
        map.MapPOIs(0).MapGUID = map.MapGUID
        map.MapPOIs(0).POI_X = 12
        map.MapPOIs(0).POI_Y = 34
        map.MapPOIs(0).POI_Image = "#FFADD8E6"
        map.MapPOIs(0).POI_Name = ""
        map.MapPOIs(0).POI_Desc = "Trough"
        Return map
    End Function

    ''' <summary>
    ''' Turns points into "x,y x,y …" in array order, so one assertion checks both the coordinates
    ''' and their order.
    ''' </summary>
    Private Shared Function Xs(ByVal pts() As dbInteraction.PolyPoints) As String
        Return String.Join(" ", pts.Select(Function(p) p.X & "," & p.Y))
    End Function

    <Fact>
    Public Sub SavedMapLoadsBackWhole()
        Dim prop As Guid = AddProperty("Save Farm")
        Dim north As Guid = AddLocation(prop, "North", "North paddock")
        Dim south As Guid = AddLocation(prop, "South", "")
        ' The third polygon points at Guid.Empty, which is no location, so loading must still
        ' return it and give it an empty paddock name.
        Dim map As dbInteraction.PropertyMap = NewMap(prop, north, south, Guid.Empty)
        ' Uses a five-point, non-rectangular outline to show that more than four points come back,
        ' in the order they were saved.
        map.MapPropertyPoly = Points(0, 0, 200, 0, 150, 120, 200, 200, 0, 200)
        map.MapPolies(1).ColourGroup = "#FF0000FF"

        db.SaveMap(map)
        Dim loaded As dbInteraction.PropertyMap = db.LoadProperty(prop)

        Assert.Equal(map.MapGUID, loaded.MapGUID)
        Assert.Equal("C:\Maps\farm.png", loaded.MapFileName)
        Assert.Equal(250.5, loaded.MapEstArea)
        Assert.Equal(40000.0, loaded.MapPixelArea)
        Assert.Equal("Hectares", loaded.AreaUnits)
        Assert.Equal("0,0 200,0 150,120 200,200 0,200", Xs(loaded.MapPropertyPoly))
        Assert.Equal(3, loaded.MapPolies.Length)
        ' Polygons are picked out by PolyGUID because the test does not rely on the order they
        ' load in.
        Dim n As dbInteraction.MapPolies = loaded.MapPolies.Single(Function(p) p.PolyGUID = map.MapPolies(0).PolyGUID)
        Assert.Equal(north, n.PaddockRef)
        Assert.Equal("North", n.PaddockName)
        Assert.Equal("North paddock", n.PaddockDesc)
        Assert.Equal("#FFFF0000", n.ColourGroup)
        Assert.Equal(30, n.LabelAnchorX)
        Assert.Equal(40, n.LabelAnchorY)
        Assert.Equal("0,0 90,0 90,90 0,90", Xs(n.PolyPoints))
        Dim s As dbInteraction.MapPolies = loaded.MapPolies.Single(Function(p) p.PolyGUID = map.MapPolies(1).PolyGUID)
        Assert.Equal("South", s.PaddockName)
        Assert.Equal("#FF0000FF", s.ColourGroup)
        Assert.Equal("100,0 190,0 190,90 100,90", Xs(s.PolyPoints))
        ' A paddock with no location yet loads with no name.
        Assert.Equal("", loaded.MapPolies.Single(Function(p) p.PaddockRef = Guid.Empty).PaddockName)
        ' Assert.Single fails unless there is exactly one point of interest, and returns it.
        Dim poi As dbInteraction.MapPOIs = Assert.Single(loaded.MapPOIs)
        Assert.Equal(12, poi.POI_X)
        Assert.Equal(34, poi.POI_Y)
        Assert.Equal("#FFADD8E6", poi.POI_Image)
        Assert.Equal("Trough", poi.POI_Desc)
    End Sub

    <Fact>
    Public Sub SecondSaveReplacesTheFirst()
        Dim prop As Guid = AddProperty("Resave Farm")
        Dim north As Guid = AddLocation(prop, "North", "")
        Dim map As dbInteraction.PropertyMap = NewMap(prop, north, AddLocation(prop, "South", ""))
        db.SaveMap(map)

        ' Cuts the map down to its first polygon and changes the outlines, the units and the
        ' points of interest. The load below must show only this second save, so the rows from the
        ' first save must not survive alongside it.
        ReDim Preserve map.MapPolies(0)
        map.MapPolies(0).PolyPoints = Points(5, 5, 60, 5, 60, 60)
        map.MapPropertyPoly = Points(1, 1, 300, 1, 300, 300)
        map.MapPOIs = Nothing
        map.AreaUnits = "Acres"
        db.SaveMap(map)
        Dim loaded As dbInteraction.PropertyMap = db.LoadProperty(prop)

        Assert.Equal("Acres", loaded.AreaUnits)
        Assert.Equal("1,1 300,1 300,300", Xs(loaded.MapPropertyPoly))
        Dim only As dbInteraction.MapPolies = Assert.Single(loaded.MapPolies)
        Assert.Equal("5,5 60,5 60,60", Xs(only.PolyPoints))
        Assert.Null(loaded.MapPOIs)
    End Sub

    <Fact>
    Public Sub LoadedMapSavesBackWhole()
        Dim prop As Guid = AddProperty("Reloaded Farm")
        Dim map As dbInteraction.PropertyMap = NewMap(prop, AddLocation(prop, "North", ""))
        db.SaveMap(map)

        ' Saving a map exactly as it was loaded must neither duplicate its polygon nor change its
        ' GUID or points.
        db.SaveMap(db.LoadProperty(prop))
        Dim loaded As dbInteraction.PropertyMap = db.LoadProperty(prop)

        Dim only As dbInteraction.MapPolies = Assert.Single(loaded.MapPolies)
        Assert.Equal(map.MapPolies(0).PolyGUID, only.PolyGUID)
        Assert.Equal("0,0 90,0 90,90 0,90", Xs(only.PolyPoints))
    End Sub

    <Fact>
    Public Sub MapRowThatFailsWritesNoPaddocks()
        Dim prop As Guid = AddProperty("Unsaved Farm")
        Dim map As dbInteraction.PropertyMap = NewMap(prop, AddLocation(prop, "North", ""))
        ' The test relies on Nothing units making the map row's save fail. It then expects no
        ' polygons or points of interest under that MapGUID, with Nothing meaning none were found.
        map.AreaUnits = Nothing

        db.SaveMap(map)

        Assert.Null(db.LoadPolygons(map.MapGUID))
        Assert.Null(db.LoadPOIs(map.MapGUID))
    End Sub

    <Fact>
    Public Sub RemovedMapLoadsAsANewMap()
        Dim prop As Guid = AddProperty("Removed Farm")
        Dim map As dbInteraction.PropertyMap = NewMap(prop, AddLocation(prop, "North", ""))
        db.SaveMap(map)

        ' After removal, loading the property gives a fresh map: a new non-empty MapGUID, an empty
        ' file name, and Nothing for the outline, polygons and points of interest.
        db.RemoveMap(map)
        Dim loaded As dbInteraction.PropertyMap = db.LoadProperty(prop)

        Assert.Equal(prop, loaded.PropertyGUID)
        Assert.NotEqual(Guid.Empty, loaded.MapGUID)
        Assert.NotEqual(map.MapGUID, loaded.MapGUID)
        Assert.Equal("", loaded.MapFileName)
        Assert.Null(loaded.MapPropertyPoly)
        Assert.Null(loaded.MapPolies)
        Assert.Null(loaded.MapPOIs)
    End Sub

    <Fact>
    Public Sub PropertiesAndTheirSites()
        Dim prop As Guid = AddProperty("Sites Farm")
        Dim other As Guid = AddProperty("Other Farm")
        Dim north As Guid = AddLocation(prop, "North", "North paddock")
        ' This location belongs to another property, so it must not appear among the sites of
        ' prop.
        AddLocation(other, "Elsewhere", "")

        Dim properties As DataTable = db.getProperties
        Dim sites As DataTable = db.GetPropertySites(prop)

        ' The database is shared with other tests, so the row is found by matching the first
        ' column's Guid value instead of by position.
        Dim row As DataRow = properties.Rows.Cast(Of DataRow).Single(Function(r) r(0).Equals(prop))
        Assert.Equal("Sites Farm", CStr(row("PropertyName")))
        Dim site As DataRow = Assert.Single(sites.Rows.Cast(Of DataRow))
        ' Compared as strings, so the test does not depend on the column's .NET type.
        Assert.Equal(north.ToString, site("LocationGUID").ToString)
        Assert.Equal("North", CStr(site("LocationCode")))
        Assert.Equal("North paddock", CStr(site("LocationDesc")))
    End Sub

End Class
