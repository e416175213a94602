''' <summary>
''' Holds one point of interest as plain data: integer X and Y coordinates plus an image string, a
''' name and a description, each a read/write property over its own private field with no
''' validation.
''' </summary>
Public Class POI

    Public Property POI_X() As Integer
        Get
            Return m_POI_X
        End Get
        Set(value As Integer)
            m_POI_X = value
        End Set
    End Property
    ''' <summary>
    ''' Integers start at 0 and strings at Nothing until set, so a new instance sits at the origin
    ''' with no image, name or description.
    ''' </summary>
    Private m_POI_X As Integer

    Public Property POI_Y() As Integer
        Get
            Return m_POI_Y
        End Get
        Set(value As Integer)
            m_POI_Y = value
        End Set
    End Property
    Private m_POI_Y As Integer

    Public Property POI_Image() As String
        Get
            Return m_POI_Image
        End Get
        Set(value As String)
            m_POI_Image = value
        End Set
    End Property
    Private m_POI_Image As String




    Public Property POI_Name() As String
        Get
            Return m_POI_Name
        End Get
        Set(value As String)
            m_POI_Name = value
        End Set
    End Property
    Private m_POI_Name As String


    Public Property POI_Desc() As String
        Get
            Return m_POI_Desc
        End Get
        Set(value As String)
            m_POI_Desc = value
        End Set
    End Property
    Private m_POI_Desc As String
End Class
