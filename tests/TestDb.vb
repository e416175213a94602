Imports System.Data.SqlClient
Imports Xunit

' The tests share one database and each inserts rows with GUIDs of its own.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The throwaway database that tests/run.sh starts, and rows for the tests.
''' </summary>
Friend Module TestDb

    ''' <summary>
    ''' The connection string comes from the VISUALFARM_TEST_DB environment variable. If that
    ''' variable is unset, ConnString is Nothing.
    ''' </summary>
    Public Function NewDb() As dbInteraction
        Dim db As New dbInteraction
        db.ConnString = Environment.GetEnvironmentVariable("VISUALFARM_TEST_DB")
        Return db
    End Function

    ''' <summary>
    ''' Runs one statement whose values are @p0, @p1 and so on.
    ''' </summary>
    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        ' Each call opens its own connection, and Using closes it even if the statement throws.
        Using connection As New SqlConnection(NewDb.ConnString)
            Dim command As New SqlCommand(sql, connection)
            For i As Integer = 0 To values.Length - 1
                ' Picks a SQL type from each value's runtime type. For AddLocation(g, prop,
                ' "North", "") that gives UniqueIdentifier, UniqueIdentifier, VarChar, VarChar.
                Dim type As SqlDbType = SqlDbType.VarChar
                If TypeOf values(i) Is Guid Then type = SqlDbType.UniqueIdentifier
                If TypeOf values(i) Is Date Then type = SqlDbType.Date
                command.Parameters.Add("@p" & i, type).Value = values(i)
            Next
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Function AddProperty(ByVal name As String) As Guid
        Dim g As Guid = Guid.NewGuid
        ' The INSERT names no columns, so the values must follow the table's column order: GUID,
        ' then name.
        Exec("INSERT INTO Account_Property VALUES (@p0, @p1)", g, name)
        Return g
    End Function

    Public Function AddLocation(ByVal propertyGUID As Guid, ByVal code As String, ByVal desc As String) As Guid
        Dim g As Guid = Guid.NewGuid
        Exec("INSERT INTO Setup_Locations VALUES (@p0, @p1, @p2, @p3)", g, propertyGUID, code, desc)
        Return g
    End Function

    Public Function AddAnimal(ByVal tag As String) As Guid
        Dim g As Guid = Guid.NewGuid
        Exec("INSERT INTO Animal_Animals VALUES (@p0, @p1)", g, tag)
        Return g
    End Function

    ''' <summary>
    ''' Pairs consecutive values into X and Y. Integer division drops an odd trailing value, so five
    ''' values give two points.
    ''' </summary>
    Public Function Points(ByVal ParamArray xy() As Double) As dbInteraction.PolyPoints()
        Dim pts((xy.Length \ 2) - 1) As dbInteraction.PolyPoints
        For i As Integer = 0 To pts.Length - 1
            pts(i).X = xy(2 * i)
            pts(i).Y = xy(2 * i + 1)
        Next
        Return pts
    End Function

End Module
