''' <summary>
''' Plain data holder for one paddock polygon on a map, kept in the polygon's Tag. PaddockGUID is
''' the location it stands for, Guid.Empty while none is assigned.
''' </summary>
Public Class Paddock

    ''' <summary>
    ''' No setter here checks, trims or copies its value, and the strings start as Nothing rather
    ''' than an empty string until something sets them.
    ''' </summary>
    Public Property PaddockName() As String
        Get
            Return m_PaddockName
        End Get
        Set(value As String)
            m_PaddockName = value
        End Set
    End Property
    ''' <summary>
    ''' Each backing field is private and used only by its own property, so the properties are the
    ''' only way a Paddock's values change.
    ''' </summary>
    Private m_PaddockName As String

    Public Property PaddockDesc() As String
        Get
            Return m_PaddockDesc
        End Get
        Set(value As String)
            m_PaddockDesc = value
        End Set
    End Property
    Private m_PaddockDesc As String

    Public Property PaddockGUID() As Guid
        Get
            Return m_PaddockGUID
        End Get
        Set(value As Guid)
            m_PaddockGUID = value
        End Set
    End Property
    Private m_PaddockGUID As Guid

    ''' <summary>
    ''' PolyGUID is stored apart from PaddockGUID and nothing in the class links them, so setting
    ''' one never changes the other.
    ''' </summary>
    Public Property PolyGUID() As Guid
        Get
            Return m_PolyGUID
        End Get
        Set(value As Guid)
            m_PolyGUID = value
        End Set
    End Property
    Private m_PolyGUID As Guid

    Public Property ColourGroup() As String
        Get
            Return m_ColourGroup
        End Get
        Set(value As String)
            m_ColourGroup = value
        End Set
    End Property
    Private m_ColourGroup As String

    ''' <summary>
    ''' The anchor coordinates and PolyPixelArea are plain Doubles that start at 0 and take any
    ''' value, negative or NaN included, without a check.
    ''' </summary>
    Public Property LabelAnchorX() As Double
        Get
            Return m_LabelAnchorX
        End Get
        Set(value As Double)
            m_LabelAnchorX = value
        End Set
    End Property
    Private m_LabelAnchorX As Double

    Public Property LabelAnchorY() As Double
        Get
            Return m_LabelAnchorY
        End Get
        Set(value As Double)
            m_LabelAnchorY = value
        End Set
    End Property
    Private m_LabelAnchorY As Double

    Public Property PolyPixelArea() As Double
        Get
            Return m_PolyPixelArea
        End Get
        Set(value As Double)
            m_PolyPixelArea = value
        End Set
    End Property
    Private m_PolyPixelArea As Double
End Class
