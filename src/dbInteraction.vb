' Reads and writes property maps in SQL Server (the map row, its outline points, its paddock
' polygons with their points, and its points of interest), lists a property's sites, and runs
' animal worksheet, filter, location and movement queries. Each method builds its own
' SqlConnection from ConnString, runs one parameterized command or adapter fill, copies the
' results into a DataTable or the nested PropertyMap structures, and closes the connection in
' Finally. LoadProperty reads the map row and then calls GetPolyPoints, LoadPolygons and LoadPOIs
' with the MapGUID; SaveMap and RemoveMap call the four Clear methods before any inserts.
' ConnString must be set before any other member is called. Most failures are swallowed and come
' back as Nothing, False, an empty string or a partly filled table; only LoadProperty shows a
' message box.
Imports System.Data.SqlClient

Public Class dbInteraction
    ''' <summary>
    ''' Connection string read by every method. Nothing is opened when it is set; each call makes
    ''' and closes its own connection from it.
    ''' </summary>
    Private _ConnString
    Public Property ConnString As String
        Get
            Return _ConnString
        End Get
        Set(value As String)
            _ConnString = value
        End Set
    End Property

    ' Retrieve the properties from the database
    Function getProperties() As DataTable
        ' No Try here, so a bad connection string or a failed query raises its exception to the
        ' caller. SqlDataAdapter.Fill opens the closed connection itself and closes it again
        ' afterwards, so no Open call is needed. All columns of Account_Property come back, and
        ' the first table of the DataSet is the one Fill just named.
        Dim myConnection As SqlConnection = New SqlConnection(ConnString)
        Dim Query As String = "SELECT * from Account_Property"
        Dim myAdapter As SqlDataAdapter = New SqlDataAdapter(Query, myConnection)

        'instantiate DataSet Object
        Dim myDS As New DataSet()

        'Populate DataSet with results
        myAdapter.Fill(myDS, "Account_Property")

        'Return DataSet Tables
        Return myDS.Tables.Item(0)
    End Function

    ' Loads the map data from the database
    Structure PropertyMap
        Public PropertyGUID As Guid
        Public MapGUID As Guid
        Public MapFileName As String
        ''' <summary>
        ''' Outline points of the whole property. They are stored in Maps_PolyPoints with the
        ''' MapGUID used as their PolyGUID, both when LoadProperty reads them and when SaveMap
        ''' writes them.
        ''' </summary>
        Public MapPropertyPoly() As PolyPoints
        Public MapPolies() As MapPolies
        Public MapPOIs() As MapPOIs
        ''' <summary>
        ''' Set to 0.0 by LoadProperty when the stored value is NULL; otherwise taken from
        ''' MapPixelSize.
        ''' </summary>
        Public MapPixelArea As Double
        ''' <summary>
        ''' Set to 0.0 by LoadProperty when the stored value is NULL; otherwise taken from
        ''' MapEstSize.
        ''' </summary>
        Public MapEstArea As Double
        Public AreaUnits As String
    End Structure

    ''' <summary>
    ''' Builds one PropertyMap from the first Maps_Properties row for the property, then loads its
    ''' children. When no row exists, it returns a map that keeps the given PropertyGUID, gets a
    ''' freshly generated MapGUID and an empty file name, and leaves its areas at 0 and its arrays
    ''' at Nothing. A later SaveMap can then write that map as a new one.
    ''' </summary>
    Function LoadProperty(ByVal PropertyGUID As Guid) As PropertyMap
        Dim myMap As New PropertyMap
        Dim myConnection As New SqlConnection(ConnString)

        Dim Query As String = "SELECT PropertyGUID, MapGUID, MapImage, MapEstSize, MapPixelSize, AreaUnits from Maps_Properties where PropertyGUID = @PropertyGUID"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@PropertyGUID", SqlDbType.UniqueIdentifier).Value = PropertyGUID

        Try
            myConnection.Open()
            Dim myReader As SqlDataReader = command.ExecuteReader()
            ' Only one Read is made, so if several rows share the PropertyGUID, only the first one
            ' the server returns is used.
            If myReader.HasRows = True Then
                myReader.Read()
                ' Ordinals follow the SELECT list: 0 PropertyGUID, 1 MapGUID, 2 MapImage, 3
                ' MapEstSize, 4 MapPixelSize, 5 AreaUnits.
                myMap.PropertyGUID = CType(myReader(0), Guid)
                myMap.MapGUID = CType(myReader(1), Guid)
                ' Implicit conversion from the reader value. A NULL MapImage cannot convert and
                ' falls into the Catch, so the map is returned with only the fields set before
                ' this line.
                myMap.MapFileName = myReader(2)
                If IsDBNull(myReader(3)) Then
                    myMap.MapEstArea = 0.0
                Else
                    myMap.MapEstArea = myReader(3)
                End If

                If IsDBNull(myReader(4)) Then
                    myMap.MapPixelArea = 0.0
                Else
                    myMap.MapPixelArea = myReader(4)
                End If

                ' Each child loader opens a separate connection while this reader is still open on
                ' myConnection. The outline points are looked up with the MapGUID itself as their
                ' PolyGUID. All three loaders return Nothing when no rows are found or an error
                ' occurs, so these arrays may be Nothing.
                myMap.MapPropertyPoly = GetPolyPoints(myReader(1))
                myMap.MapPolies = LoadPolygons(myReader(1))
                myMap.MapPOIs = LoadPOIs(myReader(1))
                ' ToString turns a NULL AreaUnits into an empty string rather than failing.
                myMap.AreaUnits = myReader(5).ToString
            Else
                myMap.PropertyGUID = PropertyGUID
                myMap.MapGUID = Guid.NewGuid
                myMap.MapFileName = ""
            End If

        Catch ex As Exception
            ' The error is shown to the user, and the partly filled map is still returned below.
            MsgBox("Failed to Load Map Data:" & ex.Message)
        Finally
            ' Closing the connection also ends the reader that is still open on it.
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return myMap
    End Function

    Structure MapPolies
        Public MapGUID As Guid
        Public PolyGUID As Guid
        ''' <summary>
        ''' Location this polygon is tied to; LoadPolygons joins it to Setup_Locations.LocationGUID
        ''' to get the name and description.
        ''' </summary>
        Public PaddockRef As Guid
        ''' <summary>
        ''' Filled from Setup_Locations.LocationCode by LoadPolygons. SaveMap does not write it.
        ''' </summary>
        Public PaddockName As String
        Public PaddockDesc As String
        Public LabelAnchorX As Integer
        Public LabelAnchorY As Integer
        Public ColourGroup As String
        ''' <summary>
        ''' Vertices of this polygon, stored in Maps_PolyPoints under PolyGUID.
        ''' </summary>
        Public PolyPoints() As PolyPoints
    End Structure

    Structure PolyPoints
        ''' <summary>
        ''' Stored in the StartPoint column of Maps_PolyPoints.
        ''' </summary>
        Public X As Double
        ''' <summary>
        ''' Stored in the EndPoint column of Maps_PolyPoints.
        ''' </summary>
        Public Y As Double
    End Structure

    Structure MapPOIs
        ''' <summary>
        ''' SaveMap writes each POI under this value rather than under the map's own MapGUID, so it
        ''' must match the map for the POI to be loaded again.
        ''' </summary>
        Public MapGUID As Guid
        Public POI_X As Integer
        Public POI_Y As Integer
        Public POI_Image As String
        Public POI_Name As String
        Public POI_Desc As String
    End Structure

    ''' <summary>
    ''' Returns every polygon of a map together with its points, or Nothing when the map has none or
    ''' any step fails. Because the join is a left outer join, a polygon whose PaddockRef matches no
    ''' location is still returned; its name and description come back as empty strings through
    ''' ToString on NULL.
    ''' </summary>
    Function LoadPolygons(ByVal mapGUID As Guid) As MapPolies()

        ' Starts with one blank element. ReDim Preserve then resizes the array to idx + 1 on each
        ' row, so three rows leave a length of 3, and the blank element is only returned when
        ' there are no rows, which the check below replaces with Nothing.
        Dim MyMapPolies(0) As MapPolies
        Dim myConnection As New SqlConnection(ConnString)

        Dim Query As String = "SELECT MapGUID, PolyGUID, PaddockRef, LocationCode, LocationDesc, LabelAnchorX, LabelAnchorY, ColourGroup from Maps_Locations left outer join Setup_Locations on Setup_Locations.LocationGUID = Maps_Locations.PaddockRef where mapGUID = @MapGUID"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text
        command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = mapGUID

        Try
            myConnection.Open()
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Dim idx As Integer = 0
            While myReader.Read = True
                ReDim Preserve MyMapPolies(idx)
                MyMapPolies(idx).MapGUID = myReader(0)
                MyMapPolies(idx).PolyGUID = myReader(1)
                ' Read as a Guid with no NULL check. A NULL PaddockRef fails the conversion, and
                ' the Catch then drops the whole list.
                MyMapPolies(idx).PaddockRef = myReader(2)
                MyMapPolies(idx).PaddockName = myReader(3).ToString
                MyMapPolies(idx).PaddockDesc = myReader(4).ToString
                ' The anchor passes through a string and is then converted to Integer. A NULL
                ' becomes an empty string, which fails that conversion and ends in the Catch.
                MyMapPolies(idx).LabelAnchorX = myReader(5).ToString
                MyMapPolies(idx).LabelAnchorY = myReader(6).ToString
                MyMapPolies(idx).ColourGroup = myReader(7).ToString
                ' One extra query on its own connection for each polygon, keyed by the polygon's
                ' PolyGUID.
                MyMapPolies(idx).PolyPoints = GetPolyPoints(myReader(1))
                idx += 1
            End While
            ' Callers get Nothing, never an empty array, when there are no polygons, so they must
            ' test for Nothing before looping.
            If idx = 0 Then
                Return Nothing
            End If
        Catch ex As Exception
            ' Any failure, including one in a nested GetPolyPoints call, discards every polygon
            ' already read.
            Return Nothing
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try
        Return MyMapPolies
    End Function

    ''' <summary>
    ''' Returns the points of interest for a map, or Nothing when there are none or an error occurs.
    ''' It grows its array with ReDim Preserve in the same way as LoadPolygons.
    ''' </summary>
    Function LoadPOIs(ByVal MapGUID As Guid) As MapPOIs()

        Dim MyMapPOIs(0) As MapPOIs
        Dim myConnection As New SqlConnection(ConnString)

        Dim Query As String = "SELECT POI_X, POI_Y, POI_Image, POI_Name, POI_Desc FROM Maps_POIs where MapGUID = @MapGUID"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text
        command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = MapGUID

        Try
            myConnection.Open()
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Dim idx As Integer = 0
            While myReader.Read = True
                ReDim Preserve MyMapPOIs(idx)
                ' Copied from the argument rather than read from the row, so every returned POI
                ' carries the map's GUID and SaveMap writes it back under that map.
                MyMapPOIs(idx).MapGUID = MapGUID
                MyMapPOIs(idx).POI_X = myReader(0)
                MyMapPOIs(idx).POI_Y = myReader(1)
                MyMapPOIs(idx).POI_Image = myReader(2).ToString
                MyMapPOIs(idx).POI_Name = myReader(3).ToString
                MyMapPOIs(idx).POI_Desc = myReader(4).ToString
                idx += 1
            End While
            If idx = 0 Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try
        Return MyMapPOIs
    End Function

    ''' <summary>
    ''' Returns the vertices stored under one PolyGUID, ordered by PolyIndex so the array follows
    ''' the stored vertex order. The result is Nothing when there are no rows or an error occurs.
    ''' The key may be a polygon's own GUID or, for a property outline, the MapGUID.
    ''' </summary>
    Function GetPolyPoints(ByVal PolyGUID As Guid) As PolyPoints()

        Dim MyPolyPoints(0) As PolyPoints
        Dim myConnection As New SqlConnection(ConnString)

        Dim Query As String = "SELECT StartPoint, EndPoint from Maps_PolyPoints where polyGUID = @PolyGUID order by PolyIndex"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text
        command.Parameters.Add("@PolyGUID", SqlDbType.UniqueIdentifier).Value = PolyGUID

        Try
            myConnection.Open()
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Dim idx As Integer = 0
            While myReader.Read = True
                ReDim Preserve MyPolyPoints(idx)
                ' StartPoint maps to X and EndPoint maps to Y, which is the reverse of how SaveMap
                ' writes them.
                MyPolyPoints(idx).X = myReader(0)
                MyPolyPoints(idx).Y = myReader(1)
                idx += 1
            End While
            If idx = 0 Then
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try
        Return MyPolyPoints
    End Function

    ''' <summary>
    ''' Lists the GUID, code and description of every location that belongs to the property. On
    ''' error it returns whatever rows were added before the failure, possibly none, with no sign
    ''' that anything failed.
    ''' </summary>
    Function GetPropertySites(ByVal PropertyGUID As Guid) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("LocationGUID")
        dt.Columns.Add("LocationCode")
        dt.Columns.Add("LocationDesc")
        Dim myConnection As New SqlConnection(ConnString)
        Dim Query As String = "SELECT [LocationGUID],[LocationCode],[LocationDesc] FROM [Setup_Locations] WHERE [PropertyGUID] = @PropertyGUID"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text
        command.Parameters.Add("@PropertyGUID", SqlDbType.UniqueIdentifier).Value = PropertyGUID

        Try
            myConnection.Open()
            ' A single array is reused. Each Rows.Add builds a new row from the array's current
            ' values, so refilling the array on the next pass does not change rows already added.
            Dim row(2) As Object
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Do While myReader.Read()
                row(0) = myReader("LocationGUID")
                row(1) = myReader("LocationCode")
                row(2) = myReader("LocationDesc")
                dt.Rows.Add(row)
            Loop
        Catch ex As Exception
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Deletes every map row for the property. It returns True even when no row matched and False
    ''' only when the delete throws. Child rows in the other map tables are left for the other Clear
    ''' methods.
    ''' </summary>
    Function ClearPropertyData(ByVal PropertyGUID As Guid) As Boolean
        Dim Query As String = "Delete From Maps_Properties Where PropertyGUID = @PropertyGUID"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@PropertyGUID", SqlDbType.UniqueIdentifier).Value = PropertyGUID
        Try
            myConnection.Open()
            command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes the paddock polygon rows of a map. Their points in Maps_PolyPoints are not touched;
    ''' SaveMap and RemoveMap clear those separately for each polygon.
    ''' </summary>
    Function ClearPaddockData(ByVal MapGUID As Guid) As Boolean
        Dim Query As String = "Delete From Maps_Locations Where MapGUID = @MapGUID"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = MapGUID
        Try
            myConnection.Open()
            command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes all points under one PolyGUID. Passing a MapGUID removes the property outline, and
    ''' passing a polygon's GUID removes that polygon's vertices.
    ''' </summary>
    Function ClearPolyPoints(ByVal PolyGUID As Guid) As Boolean
        Dim Query As String = "Delete From Maps_PolyPoints Where PolyGUID = @PolyGUID"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@PolyGUID", SqlDbType.UniqueIdentifier).Value = PolyGUID
        Try
            myConnection.Open()
            command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes every point of interest stored under the MapGUID. It returns True on success,
    ''' including when nothing matched.
    ''' </summary>
    Function ClearPOIs(ByVal MapGUID As Guid) As Boolean
        Dim Query As String = "Delete From Maps_POIs Where MapGUID = @MapGUID"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = MapGUID
        Try
            myConnection.Open()
            command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
    End Function

    Function SaveMap(ByVal MapData As PropertyMap) As Boolean

        ' Each delete and insert below opens its own connection and commits on its own. If the map
        ' row cannot be written, nothing more is written and the result is False. Any later error
        ' is caught and dropped, so a save that fails partway leaves the rows that were already
        ' written.
        Try
            'Delete any existing map data associated with this PropertyGUID
            ClearPropertyData(MapData.PropertyGUID)
            ' No column list is given, so the eight values must match the column order of
            ' Maps_Properties exactly.
            Dim Query As String = "Insert into Maps_Properties Values(@PropertyGUID, @MapGUID, @MapImage, @MapEstSize, @MapPixelSize, @ModifiedDate, @ModifiedBy, @AreaUnits)"
            Dim myConnection As New SqlConnection(ConnString)
            Dim command As New SqlCommand(Query, myConnection)
            command.CommandType = CommandType.Text
            command.Parameters.Add("@PropertyGUID", SqlDbType.UniqueIdentifier).Value = MapData.PropertyGUID
            command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = MapData.MapGUID
            command.Parameters.Add("@MapImage", SqlDbType.VarChar).Value = MapData.MapFileName
            command.Parameters.Add("@MapEstSize", SqlDbType.Float).Value = MapData.MapEstArea
            command.Parameters.Add("@MapPixelSize", SqlDbType.Float).Value = MapData.MapPixelArea
            ' Local time of this machine. Every row this method writes is stamped with the fixed
            ' user "Sys".
            command.Parameters.Add("@ModifiedDate", SqlDbType.DateTime).Value = DateTime.Now
            command.Parameters.Add("@ModifiedBy", SqlDbType.VarChar).Value = "Sys"
            command.Parameters.Add("@AreaUnits", SqlDbType.VarChar).Value = MapData.AreaUnits

            Try
                myConnection.Open()
                command.ExecuteNonQuery()
            Catch ex As Exception
                ' Returning here skips all the child writes. The old map row was already deleted
                ' by ClearPropertyData, so the property is left with no map row.
                Return False
            Finally
                myConnection.Close()
            End Try

            'Delete any existing PolyPoint data for this map (if it exists) - this will delete polyPoint data associated with the MapGUID
            ClearPolyPoints(MapData.MapGUID)

            ' The outline is written under the MapGUID as its PolyGUID, which matches how
            ' LoadProperty reads it back. Each point uses its own connection, and a failing point
            ' is skipped silently: of four points where the third fails, three rows are stored.
            If Not MapData.MapPropertyPoly Is Nothing Then
                For Each point As PolyPoints In MapData.MapPropertyPoly
                    ' This insert names its columns, so it does not depend on the table's column
                    ' order, unlike the polygon point insert further down.
                    Query = "Insert into Maps_PolyPoints (PolyPointGUID, PolyGUID, StartPoint, EndPoint, ModifiedDate, ModifiedBy) Values(@PolyPointGUID, @PolyGUID, @StartPoint, @EndPoint, @ModifiedDate, @ModifiedBy)"
                    myConnection = New SqlConnection(ConnString)
                    command = New SqlCommand(Query, myConnection)

                    command.CommandType = CommandType.Text
                    command.Parameters.Add("@PolyPointGUID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid
                    command.Parameters.Add("@PolyGUID", SqlDbType.UniqueIdentifier).Value = MapData.MapGUID
                    command.Parameters.Add("@StartPoint", SqlDbType.Float).Value = point.X
                    command.Parameters.Add("@EndPoint", SqlDbType.Float).Value = point.Y
                    command.Parameters.Add("@ModifiedDate", SqlDbType.DateTime).Value = DateTime.Now
                    command.Parameters.Add("@ModifiedBy", SqlDbType.VarChar).Value = "Sys"

                    Try
                        myConnection.Open()
                        command.ExecuteNonQuery()
                    Catch ex As Exception
                    Finally
                        myConnection.Close()
                    End Try
                Next
            End If
            ' The old POIs of the map are removed before the current set is inserted. A POI whose
            ' own MapGUID differs from the map's is written under that other GUID instead.
            ClearPOIs(MapData.MapGUID)


            If Not IsNothing(MapData.MapPOIs) Then
                For Each POI As MapPOIs In MapData.MapPOIs
                    Query = "Insert into Maps_POIs Values(@MapGUID, @POIGUID, @POI_X, @POI_Y, @POI_Image, @POI_Name, @POI_Desc, @ModifiedDate, @ModifiedBy)"
                    myConnection = New SqlConnection(ConnString)
                    command = New SqlCommand(Query, myConnection)

                    command.CommandType = CommandType.Text
                    ' Taken from each POI, not from MapData.MapGUID. POIs from LoadPOIs already
                    ' carry the map's GUID, but newly created POIs must have it set by the caller.
                    command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = POI.MapGUID
                    command.Parameters.Add("@POIGUID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid
                    command.Parameters.Add("@POI_X", SqlDbType.Float).Value = POI.POI_X
                    command.Parameters.Add("@POI_Y", SqlDbType.Float).Value = POI.POI_Y
                    command.Parameters.Add("@POI_Image", SqlDbType.VarChar).Value = POI.POI_Image
                    command.Parameters.Add("@POI_Name", SqlDbType.VarChar).Value = POI.POI_Name
                    command.Parameters.Add("@POI_Desc", SqlDbType.VarChar).Value = POI.POI_Desc
                    command.Parameters.Add("@ModifiedDate", SqlDbType.DateTime).Value = DateTime.Now
                    command.Parameters.Add("@ModifiedBy", SqlDbType.VarChar).Value = "Sys"

                    Try
                        myConnection.Open()
                        command.ExecuteNonQuery()
                    Catch ex As Exception
                    Finally
                        myConnection.Close()
                    End Try

                Next
            End If

            ' Removes the location rows of the map. Polygon points are cleared only for the
            ' polygons still listed in MapData.MapPolies, each just before that polygon is
            ' reinserted.
            ClearPaddockData(MapData.MapGUID)
            If Not IsNothing(MapData.MapPolies) Then
                For Each iPolies As MapPolies In MapData.MapPolies
                    ClearPolyPoints(iPolies.PolyGUID)
                    ' iPolies is a copy of the structure, so this assignment changes only the loop
                    ' variable, not the element held in MapData.
                    If iPolies.PaddockDesc Is Nothing Then iPolies.PaddockDesc = ""
                    ' There is no column list here either, so the ten values must follow the
                    ' column order of Maps_Locations. PaddockName is not written; LoadPolygons
                    ' reads it back through the join on PaddockRef.
                    Query = "Insert into Maps_Locations Values(@MapLocationGUID, @MapGUID, @PolyGUID, @PaddockRef, @PaddockDesc, @LabelAnchorX, @LabelAnchorY, @ColourGroup, @ModifiedDate, @ModifiedBy)"
                    myConnection = New SqlConnection(ConnString)
                    command = New SqlCommand(Query, myConnection)

                    command.CommandType = CommandType.Text
                    command.Parameters.Add("@MapLocationGUID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid
                    ' Taken from the polygon, not from MapData. A polygon carrying another MapGUID
                    ' is written under that map, and neither ClearPaddockData nor LoadPolygons for
                    ' this map will find it.
                    command.Parameters.Add("@MapGUID", SqlDbType.UniqueIdentifier).Value = iPolies.MapGUID
                    command.Parameters.Add("@PolyGUID", SqlDbType.UniqueIdentifier).Value = iPolies.PolyGUID
                    command.Parameters.Add("@PaddockRef", SqlDbType.UniqueIdentifier).Value = iPolies.PaddockRef
                    ' The column always receives an empty string. LoadPolygons takes the
                    ' description from Setup_Locations.LocationDesc, not from this column.
                    command.Parameters.Add("@PaddockDesc", SqlDbType.VarChar).Value = ""
                    command.Parameters.Add("@LabelAnchorX", SqlDbType.Int).Value = iPolies.LabelAnchorX
                    command.Parameters.Add("@LabelAnchorY", SqlDbType.Int).Value = iPolies.LabelAnchorY
                    command.Parameters.Add("@ColourGroup", SqlDbType.VarChar).Value = iPolies.ColourGroup
                    command.Parameters.Add("@ModifiedDate", SqlDbType.DateTime).Value = DateTime.Now
                    command.Parameters.Add("@ModifiedBy", SqlDbType.VarChar).Value = "Sys"

                    Try
                        myConnection.Open()
                        command.ExecuteNonQuery()
                    Catch ex As Exception
                    Finally
                        myConnection.Close()
                    End Try

                    ' Vertices are written under the polygon's PolyGUID, the key GetPolyPoints
                    ' uses, with one connection per point and with errors swallowed as for the
                    ' outline.
                    If Not iPolies.PolyPoints Is Nothing Then
                        For Each point As PolyPoints In iPolies.PolyPoints
                            Query = "Insert into Maps_PolyPoints Values(@PolyPointGUID, @PolyGUID, @StartPoint, @EndPoint, @ModifiedDate, @ModifiedBy)"
                            myConnection = New SqlConnection(ConnString)
                            command = New SqlCommand(Query, myConnection)

                            command.CommandType = CommandType.Text
                            command.Parameters.Add("@PolyPointGUID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid
                            command.Parameters.Add("@PolyGUID", SqlDbType.UniqueIdentifier).Value = iPolies.PolyGUID
                            command.Parameters.Add("@StartPoint", SqlDbType.Float).Value = point.X
                            command.Parameters.Add("@EndPoint", SqlDbType.Float).Value = point.Y
                            command.Parameters.Add("@ModifiedDate", SqlDbType.DateTime).Value = DateTime.Now
                            command.Parameters.Add("@ModifiedBy", SqlDbType.VarChar).Value = "Sys"

                            Try
                                myConnection.Open()
                                command.ExecuteNonQuery()
                            Catch ex As Exception
                            Finally
                                myConnection.Close()
                            End Try
                        Next
                    End If

                Next
            End If
            ' Reached even if some point, POI or polygon inserts failed, because their inner Catch
            ' blocks swallow the errors. An exception that reaches the outer Catch leaves no
            ' Return, so the function gives the Boolean default, False.
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' The same deletes as in SaveMap, with no inserts after them. Errors are swallowed, and
    ''' no result is assigned.
    ''' </summary>
    Function RemoveMap(ByVal MapData As PropertyMap) As Boolean
        Try
            'Delete any existing map data associated with this PropertyGUID
            ClearPropertyData(MapData.PropertyGUID)
            'Delete any PolyPoint data associated with the map
            ClearPolyPoints(MapData.MapGUID)
            ' Polygon points can only be cleared from the GUIDs carried in MapData. The map passed
            ' in must therefore hold its polygons, as one from LoadProperty does, or their points
            ' stay in Maps_PolyPoints.
            If Not IsNothing(MapData.MapPolies) Then
                For Each iPolies As MapPolies In MapData.MapPolies
                    ClearPolyPoints(iPolies.PolyGUID)
                Next
            End If
            'Delete any map POI data
            ClearPOIs(MapData.MapGUID)
            'Delete any paddocks
            ClearPaddockData(MapData.MapGUID)
        Catch ex As Exception

        End Try

    End Function


#Region "Animal Module"
    ''' <summary>
    ''' Returns the distinct worksheet names of type 'A' in alphabetical order, followed by one
    ''' extra row holding an empty name. If the query fails, the empty row is not added and the
    ''' table may be empty.
    ''' </summary>
    Function GetWorksheets() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("WorksheetName")
        Dim myConnection As New SqlConnection(ConnString)
        Dim Query As String = "SELECT Distinct WorksheetName from Shared_Worksheet where Type = 'A' order by WorksheetName"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text

        Try
            myConnection.Open()
            Dim row(0) As Object
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Do While myReader.Read()
                row(0) = myReader("WorksheetName")
                dt.Rows.Add(row)
            Loop
            ' Added after the loop, so the blank entry always comes last, after the sorted names.
            row(0) = ""
            dt.Rows.Add(row)
        Catch ex As Exception
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Copies only FilterName and WhereClause out of the full header row, for filters of type 'A'
    ''' in name order. A final row with both fields empty is appended, unless the query failed
    ''' first.
    ''' </summary>
    Function GetFilters() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("FilterName")
        dt.Columns.Add("WhereClause")
        Dim myConnection As New SqlConnection(ConnString)
        Dim Query As String = "SELECT * from Setup_Filter_Header where Type = 'A' order by FilterName"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text

        Try
            myConnection.Open()
            Dim row(1) As Object
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Do While myReader.Read()
                row(0) = myReader("FilterName")
                row(1) = myReader("WhereClause")
                dt.Rows.Add(row)
            Loop
            row(0) = ""
            row(1) = ""
            dt.Rows.Add(row)
        Catch ex As Exception
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Runs the stored procedure up_AnimalWorksheetFilter with a base SELECT, the filter text, an
    ''' empty join and the worksheet name. It collects the tag and GUID of each returned animal. The
    ''' reader finds columns by name, so the procedure's result must include AnimalTag and
    ''' AnimalGUID. Errors yield the rows read so far.
    ''' </summary>
    Function Animals_GetAnimals(ByVal filter As String, ByVal worksheet As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("AnimalTag")
        dt.Columns.Add("AnimalGUID")

        Dim myConnection As New SqlConnection(ConnString)
        Dim storedProcedure = "up_AnimalWorksheetFilter"

        Dim StmtField As String = "SELECT AnimalTag, AnimalGUID from Animal_Animals"

        Dim command As SqlCommand = New SqlCommand(storedProcedure, myConnection)

        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Add("@SQLSTATEMENT", SqlDbType.VarChar).Value = StmtField
        command.Parameters.Add("@SQLWHERE", SqlDbType.VarChar).Value = filter
        command.Parameters.Add("@INNERJOIN", SqlDbType.VarChar).Value = ""
        command.Parameters.Add("@WORKSHEETNAME", SqlDbType.VarChar).Value = worksheet

        Try
            myConnection.Open()
            Dim row(1) As Object
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Do While myReader.Read()
                row(0) = myReader("AnimalTag")
                row(1) = myReader("AnimalGUID")
                dt.Rows.Add(row)
            Loop
        Catch ex As Exception
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return dt
    End Function

    Function Animals_GetAnimalsInLocation(ByVal setdate As DateTime) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("AnimalGUID")
        dt.Columns.Add("AnimalTag")
        dt.Columns.Add("LocationGUID")

        Dim myConnection As New SqlConnection(ConnString)

        ' Calls fn_GetAnimalsCurrentLocation once for each animal as at @DT. The result is aliased
        ' CurrentLocationGUID, while the table names that column LocationGUID.
        Dim StmtField As String = "select AnimalGUID, AnimalTag, dbo.fn_GetAnimalsCurrentLocation(AnimalGUID, @DT) as 'CurrentLocationGUID' from Animal_Animals"

        Dim command As SqlCommand = New SqlCommand(StmtField, myConnection)
        command.CommandType = CommandType.Text
        ' SqlDbType.Date sends only the date part of setdate, so any time of day is ignored.
        command.Parameters.Add("@DT", SqlDbType.Date).Value = setdate
        Try
            myConnection.Open()
            Dim row(2) As Object
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Do While myReader.Read()
                row(0) = myReader("AnimalGUID")
                row(1) = myReader("AnimalTag")
                ' An animal with no current location gets DBNull in this column rather than being
                ' left out.
                row(2) = myReader("CurrentLocationGUID")
                dt.Rows.Add(row)
            Loop
        Catch ex As Exception
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the LocationCode of one location. When no location matches, ExecuteScalar returns
    ''' Nothing, so the result is Nothing rather than an empty string. Any error returns an empty
    ''' string.
    ''' </summary>
    Function GetLocName(ByVal LocationGUID As Guid) As String
        Dim ret As String = ""
        Dim Query As String = "select LocationCode from Setup_Locations where LocationGUID = @LocationGUID"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@LocationGUID", SqlDbType.UniqueIdentifier).Value = LocationGUID
        Try
            myConnection.Open()
            ret = CType(command.ExecuteScalar(), String)
        Catch ex As Exception
            Return ""
        Finally
            myConnection.Close()
        End Try
        Return ret
    End Function

    Function Animals_AddAnimalMovement(ByVal AnimalGUID As Guid, ByVal MoveToLocGUID As Guid, ByVal MoveDate As DateTime, ByVal Vendor As String, ByVal MoveNote As String, MobActionGUID As Guid) As Boolean

        ' SequenceNo is computed on the server in the same statement by fn_NextMovementSequence
        ' from the animal and the movement date, so the caller never supplies it.
        Dim Query As String = "INSERT INTO Animal_Movements(MovementGUID, AnimalGUID, MovementDate, Note, LocationGUID, SentNLIS, VendorDec, SequenceNo, MobActionGUID, ModifiedDate, ModifiedBy) " & _
            "VALUES(@MovementGUID, @AnimalGUID, @MovementDate, @Note, @LocationGUID, @SentNLIS, @VendorDec, dbo.fn_NextMovementSequence(@AnimalGUID, @MovementDate), @MobActionGUID, @ModifiedDate, @ModifiedBy)"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@MovementGUID", SqlDbType.UniqueIdentifier).Value = Guid.NewGuid()
        command.Parameters.Add("@AnimalGUID", SqlDbType.UniqueIdentifier).Value = AnimalGUID
        ' Sent as a Date, so the time part of MoveDate is dropped. The same date also goes into
        ' the sequence function.
        command.Parameters.Add("@MovementDate", SqlDbType.Date).Value = MoveDate
        command.Parameters.Add("@Note", SqlDbType.VarChar).Value = MoveNote
        command.Parameters.Add("@LocationGUID", SqlDbType.UniqueIdentifier).Value = MoveToLocGUID
        ' Every new movement is stored with SentNLIS set to 0.
        command.Parameters.Add("@SentNLIS", SqlDbType.Bit).Value = 0
        command.Parameters.Add("@VendorDec", SqlDbType.VarChar).Value = Vendor
        command.Parameters.Add("@MobActionGUID", SqlDbType.UniqueIdentifier).Value = MobActionGUID
        command.Parameters.Add("@ModifiedDate", SqlDbType.DateTime).Value = DateTime.Now
        command.Parameters.Add("@ModifiedBy", SqlDbType.VarChar).Value = "Sys"
        Try
            myConnection.Open()
            command.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Compares the animal's location as at ddate with LocationGUID by comparing their text forms.
    ''' Both sides come from Guid.ToString, so their formats match. A NULL location becomes an empty
    ''' string and compares unequal, and any error returns False. The initial True is overwritten on
    ''' every path that does not fail.
    ''' </summary>
    Function Animals_AnimalIsAlreadyInDestination(ByVal AnimalGUID As Guid, ByVal LocationGUID As Guid, ByVal ddate As Date) As Boolean
        Dim ret As Boolean = True
        Dim Query As String = "select dbo.fn_GetAnimalsCurrentLocation(@AnimalGUID, @Date)"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@AnimalGUID", SqlDbType.UniqueIdentifier).Value = AnimalGUID
        command.Parameters.Add("@Date", SqlDbType.Date).Value = ddate
        Try
            myConnection.Open()
            Dim CurLoc As String = command.ExecuteScalar.ToString
            If LocationGUID.ToString = CurLoc Then
                ret = True
            Else
                ret = False
            End If
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Takes the latest FreeDate for the animal and reports a withholding when that date is on or
    ''' after ddate. For example, a free date equal to ddate gives True, and a free date one day
    ''' earlier than ddate gives False. No row, an empty value, or any error gives False.
    ''' </summary>
    Function Animals_AnimalisWithHeld(ByVal AnimalGUID As Guid, ByVal ddate As Date) As Boolean
        Dim ret As Boolean = True
        Dim Query As String = "SELECT top 1 FreeDate FROM fn_GetAnimalsQAFreeDate(@AnimalGUID) order by FreeDate Desc"
        Dim myConnection As New SqlConnection(ConnString)
        Dim command As New SqlCommand(Query, myConnection)
        command.CommandType = CommandType.Text
        command.Parameters.Add("@AnimalGUID", SqlDbType.UniqueIdentifier).Value = AnimalGUID
        Try
            myConnection.Open()
            ' The scalar is converted to a string and then back to a Date below, so the value must
            ' survive that round trip under the current culture's date format.
            Dim FreeDateStr As String = CType(command.ExecuteScalar(), String)
            If Not IsNothing(FreeDateStr) AndAlso FreeDateStr.Length > 0 Then
                Dim FreeDate As Date = CType(FreeDateStr, Date)
                If FreeDate >= ddate Then 'animal has a withholding
                    ret = True
                Else
                    ret = False
                End If
            Else
                ret = False
            End If
        Catch ex As Exception
            Return False
        Finally
            myConnection.Close()
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Counts the animals currently in each location of the property as at AsAtDate. The left outer
    ''' join keeps every location, and COUNT(A.AnimalGUID) skips the NULLs from unmatched rows, so
    ''' an empty location is listed with a count of 0 instead of being dropped.
    ''' </summary>
    Function GetPropertySitePopulations(ByVal PropertyGUID As Guid, ByVal AsAtDate As Date) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("LocationGUID")
        ' Typed as Integer so the counts sort and compare as numbers. LocationGUID keeps the
        ' default column type.
        dt.Columns.Add("AnimalCount", GetType(Integer))
        Dim myConnection As New SqlConnection(ConnString)
        Dim Query As String = "select  L.LocationGUID, COUNT(A.AnimalGUID) from Setup_Locations L " & _
                            "left outer join Animal_Animals A on dbo.fn_GetAnimalsCurrentLocation(A.AnimalGUID, @CurDate) = L.LocationGUID " & _
                            "Where L.PropertyGUID = @PropGUID group by L.LocationGUID"
        Dim command As SqlCommand = New SqlCommand(Query, myConnection)

        command.CommandType = CommandType.Text
        command.Parameters.Add("@PropGUID", SqlDbType.UniqueIdentifier).Value = PropertyGUID
        command.Parameters.Add("@CurDate", SqlDbType.Date).Value = AsAtDate
        Try
            myConnection.Open()
            Dim row(1) As Object
            Dim myReader As SqlDataReader = command.ExecuteReader()
            Do While myReader.Read()
                ' Read by ordinal because the COUNT column has no alias.
                row(0) = myReader(0)
                row(1) = myReader(1)
                dt.Rows.Add(row)
            Loop
        Catch ex As Exception
        Finally
            myConnection.Close()
            myConnection.Dispose()
        End Try

        Return dt
    End Function
#End Region

End Class
