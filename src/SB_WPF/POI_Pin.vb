' Sealed WPF shape drawn as a map pin; each read of DefiningGeometry traces a fresh StreamGeometry
' through one helper and freezes it.
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Media

Namespace SB_WPF

    Public NotInheritable Class POI_Pin
        Inherits Shape
        Protected Overrides ReadOnly Property DefiningGeometry() As Media.Geometry
            Get
                ' Create a StreamGeometry for describing the shape
                Dim geometry As New StreamGeometry()
                geometry.FillRule = FillRule.EvenOdd

                Using context As StreamGeometryContext = geometry.Open()
                    InternalDrawPinGeometry(context)
                End Using


                ' Freeze the geometry for performance benefits
                geometry.Freeze()

                Return geometry
            End Get
        End Property

        Private Sub InternalDrawPinGeometry(context As StreamGeometryContext)
            Dim p0 As New Point(6, 0)
            Dim p1 As New Point(0, 14)
            Dim p2 As New Point(10, 2)

            ' Filled, closed figure: from (6,0) down to the point at (0,14), back up to (10,2),
            ' then arcing home.
            context.BeginFigure(p0, True, True)
            context.LineTo(p1, True, True)
            context.LineTo(p2, True, True)


            ' Equal 10-unit radii make the -30 rotation irrelevant; the large-arc flag takes the
            ' long way round, forming the round head.
            context.ArcTo(p0, New Size(10, 10), -30, True, SweepDirection.Counterclockwise, True, True)

        End Sub
    End Class
End Namespace
