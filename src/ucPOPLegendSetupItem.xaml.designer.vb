Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class PopLegendSetupItem
    Inherits UserControl

    Private _Colour As System.Windows.Media.Color
    
    Private _PopLabel As String
    
    Private _PopMin As Int32
    
    Private _PopMax As Int32
    
    #Region "Events"
    Public Event RemovePopItem As EventHandler
    #End Region

    #Region "Properties"
    Public Property Colour() As Color
        Get
            Return _Colour
        End Get
        Set(ByVal NewVal As Color)
            _Colour = NewVal
        End Set
    End Property

    Public Property PopLabel() As String
        Get
            Return _PopLabel
        End Get
        Set(ByVal NewVal As String)
            _PopLabel = NewVal
        End Set
    End Property

    Public Property PopMin() As Int32
        Get
            Return _PopMin
        End Get
        Set(ByVal NewVal As Int32)
            _PopMin = NewVal
        End Set
    End Property

    Public Property PopMax() As Int32
        Get
            Return _PopMax
        End Get
        Set(ByVal NewVal As Int32)
            _PopMax = NewVal
        End Set
    End Property
#End Region
    Private Sub PopLegendSetupItem_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Rectangle1.Stroke = New System.Windows.Media.SolidColorBrush(Colour)
        Rectangle1.Fill = New System.Windows.Media.SolidColorBrush(Colour)
        Label1.Content = PopLabel
    End Sub

#Region "Functions and Methods"
    Public Sub HideRemoveButton()
        btnRemove.Visibility = Visibility.Hidden
    End Sub

    Public Sub ShowRemoveButton()
        btnRemove.Visibility = Visibility.Visible
    End Sub
#End Region


    Public Sub New()
        MyBase.New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub New(ByVal PopColour As Color, ByVal GroupLabel As String)
        MyBase.New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Colour = PopColour
        PopLabel = GroupLabel

    End Sub

    Private Sub btnRemove_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemove.Click
        RaiseEvent RemovePopItem(Me, e)
    End Sub

End Class
