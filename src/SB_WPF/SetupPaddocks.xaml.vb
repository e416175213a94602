' Edits one property's map in a WPF window. Paddock outlines, a property perimeter with a grey
' mask outside it and coloured POI pins sit on a background image and are saved through
' dbInteraction. The mode toggle buttons set exclusive flags (_mapping, _propmapping, _moving,
' _nav, _pointer, _MovingLabels), and the window-level preview mouse handlers branch on them:
' mouse-down adds outline points or picks a shape, mouse-move draws the rubber-band line or drags,
' and mouse-up commits the position. Each paddock polygon carries a Paddock in its Tag and each
' pin a POI, so SaveProperty rebuilds CurrentMap's arrays by walking MasterCanvas.Children. Labels
' are adorners that AddPolyLabels rebuilds whenever LabelsRequired is set, and it is called from
' LayoutUpdated. ConnString must be set before Loaded, and CurrentMap must be filled by
' LoadProperty before any area estimate or save reads it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.TextFormatting
Imports System.Windows.Shapes
Imports System.Windows.Documents
Imports VisualFarm.WPFShapeTextDecoration

Namespace SB_WPF

    Partial Public Class SetupPaddocksWindow
        ''' <summary>
        ''' Set by almost every edit handler and by text changes in the image and size boxes. It is
        ''' cleared only at the end of LoadProperty, after a save that succeeds, and while a map is
        ''' being removed. Closing and switching property both check it to offer a save.
        ''' </summary>
        Private SaveRequired As Boolean = False
        ''' <summary>
        ''' One dialog instance is kept for the window's life, so FileName still holds the last
        ''' chosen path the next time the browse button is used.
        ''' </summary>
        Private ofd As New Microsoft.Win32.OpenFileDialog
        Private DragObject As Object = Nothing
        ''' <summary>
        ''' True when the current list drag came from the POI palette. It makes the drag image move
        ''' through UpdatePOIPosition instead of UpdatePosition.
        ''' </summary>
        Private DragObjectIsImage As Boolean = False
        ''' <summary>
        ''' True from the start of a list drag until a drop or a pointer-mode mouse-up. While it is
        ''' set in pointer mode, mouse moves reposition the drag image.
        ''' </summary>
        Private DragStarted As Boolean = False
        Private DragParent As ListBox = Nothing
        ''' <summary>
        ''' The first flag of each pair is the mode chosen by a toggle button. The matching
        ''' "started" flag means a click in that mode has begun an action (an outline with at least
        ''' one point, or a grab) that mouse-move and mouse-up must continue.
        ''' </summary>
        Private _mapping As Boolean = False
        Private _mappingstarted As Boolean = False
        ''' <summary>
        ''' Same pairing as the paddock tracing flags, but for the single property perimeter
        ''' polygon.
        ''' </summary>
        Private _propmapping As Boolean = False
        Private _propmappingstarted As Boolean = False
        ''' <summary>
        ''' Move mode drags whole paddock polygons or pins by changing their Canvas.Left and
        ''' Canvas.Top, not their points.
        ''' </summary>
        Private _moving As Boolean = False
        Private _movingstarted As Boolean = False
        ''' <summary>
        ''' Label moving mode. _movingLabel is the text adorner grabbed on mouse-down, and it stays
        ''' Nothing until a label is actually clicked.
        ''' </summary>
        Private _MovingLabels As Boolean = False
        Private _movingLabel As WPFShapeTextDecoration.TextShapeDecoration = Nothing
        Private _movingstartedLabel As Boolean = False
        ''' <summary>
        ''' Navigation (hand-scroll) mode and whether a scroll drag is in progress.
        ''' </summary>
        Private _nav As Boolean = False
        Private _navstarted As Boolean = False
        ''' <summary>
        ''' Pointer mode is the default. It selects and raises shapes and hosts list drags.
        ''' </summary>
        Private _pointer As Boolean = True
        Private _paddockmoving As Boolean = False
        ''' <summary>
        ''' Scroll viewer offsets captured when a navigation drag starts, so each mouse move scrolls
        ''' relative to where the drag began.
        ''' </summary>
        Private _navStartX As Double = 0
        Private _navStartY As Double = 0
        ''' <summary>
        ''' Segments of the outline being traced. The last slot is reserved for the rubber-band line
        ''' that is currently following the mouse, so a single-element array means no segment has
        ''' been committed yet.
        ''' </summary>
        Private _NewPoly(0) As LineGeometry
        ''' <summary>
        ''' Shared by the move, label-move and navigation drags. It holds either the grab point
        ''' inside the shape or the mouse position at drag start, and it is reset to 0 on mouse-up.
        ''' </summary>
        Private XOffset As Double = 0
        Private YOffset As Double = 0
        ''' <summary>
        ''' Shape being dragged in move mode. At most one of the two is set during a drag.
        ''' </summary>
        Private MovingPoly As Polygon = Nothing
        Private MovingPOI As POI_Pin = Nothing
        ''' <summary>
        ''' Targets of the context menus. Right-click sets them and MenuItemClicked reads them. A
        ''' right-click on a pin clears ActivePoly so that the menu acts on the pin.
        ''' </summary>
        Private ActivePoly As Polygon = Nothing
        Private ActivePOI As POI_Pin = Nothing
        ''' <summary>
        ''' Highest z-index handed to a paddock or to the tracing path. Pins are renumbered from one
        ''' above it. The perimeter (1000) and its mask (999) use fixed values. It starts at 1, above
        ''' the 0 that every new shape has, so a new shape is always below it and gets raised.
        ''' </summary>
        Private zIndex As Integer = 1
        ''' <summary>
        ''' Rubber-band segment that runs from the last placed point to the mouse. It is Nothing
        ''' when no outline is being traced, and a non-Nothing value is how the click handler knows
        ''' tracing is under way.
        ''' </summary>
        Private link As LineGeometry
        ''' <summary>
        ''' True until SetupPaddocks_Loaded finishes. It suppresses save prompts, slider scaling,
        ''' pointer-mode setup and unit-conversion prompts.
        ''' </summary>
        Private formloading As Boolean = True
        ''' <summary>
        ''' Map record of the selected property as loaded from dbInteraction. Many handlers
        ''' dereference it without checking, so a property has to be loaded before the map is
        ''' edited.
        ''' </summary>
        Private CurrentMap As dbInteraction.PropertyMap
        ''' <summary>
        ''' Asks the next LayoutUpdated to rebuild the paddock labels. It is set whenever polygons
        ''' are added or their names or anchors change.
        ''' </summary>
        Private LabelsRequired As Boolean = False
        Private LeftOffset As Integer = 0
        Private TopOffset As Integer = 0
        ''' <summary>
        ''' Set after the POI palette is opened. It suppresses paddock hover highlighting and
        ''' mouse-wheel zoom until another mode button clears it.
        ''' </summary>
        Private AddingPOI As Boolean = False
        Private POImoving As Boolean = False
        ''' <summary>
        ''' Built once in SetupPaddocks_Loaded and shared by every shape of the matching kind, so a
        ''' menu click relies on ActivePoly or ActivePOI to know which shape was right-clicked.
        ''' </summary>
        Private polyContextMenu As ContextMenu
        Private poiContextMenu As ContextMenu
        Private PropPolyContextMenu As ContextMenu
        ''' <summary>
        ''' Drag image on MasterGrid's adorner layer. It is replaced at the start of each list drag
        ''' and taken off the layer by RemoveAdorner.
        ''' </summary>
        Private dragAdorner As AdornerDragDrop = Nothing
        ''' <summary>
        ''' ListBox the current drag started from, kept for DropHandler.
        ''' </summary>
        Private dragSource As ListBox = Nothing
        ''' <summary>
        ''' Receives ConnString in SetupPaddocks_Loaded. All loading, saving and removal of maps
        ''' goes through it.
        ''' </summary>
        Private dbcls As New dbInteraction()

        'Conn String
        Private _ConnString As String = ""
        ''' <summary>
        ''' Must be set before the window loads, because SetupPaddocks_Loaded passes it to dbcls.
        ''' </summary>
        Public Property ConnString() As String
            Get
                Return Me._ConnString
            End Get
            Set(ByVal value As String)
                Me._ConnString = value
            End Set
        End Property

        ''' <summary>
        ''' Drag payload made from a row of the location list. PaddockDropped copies both fields to
        ''' the paddock, and a paddock counts as already using the location only when both its name
        ''' and its GUID match.
        ''' </summary>
        Public Structure strPaddockRef
            Public PaddockName As String
            Public PaddockGUID As Guid
        End Structure

        ''' <summary>
        ''' Yes saves and then lets the window close, No closes without saving, and Cancel keeps the
        ''' window open. Nothing is asked when there are no pending changes.
        ''' </summary>
        Private Sub SetupPaddocks_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

            If Me.SaveRequired Then
                Dim Result As MsgBoxResult = MsgBox("Would you like to save any changes you have made to the current map?", MsgBoxStyle.YesNoCancel, "Save Changes?")
                If Result = MsgBoxResult.Yes Then
                    SaveProperty()
                ElseIf Result = MsgBoxResult.Cancel Then
                    e.Cancel = True
                End If
            End If

        End Sub

        ''' <summary>
        ''' The context menus are built first, because every polygon and pin that is loaded later is
        ''' given one. Selecting index 0 raises ComboBox1_SelectionChanged, which loads the first
        ''' property while formloading is still True, so no save prompt appears. formloading is
        ''' cleared before the pointer button is checked, because btnpointer_Checked ignores the
        ''' event while loading.
        ''' </summary>
        Private Sub SetupPaddocks_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
            'Initialize conn string
            Me.dbcls.ConnString = Me.ConnString

            'initialize context menu for polys
            Try
                polyContextMenu = New ContextMenu
                AddHandler polyContextMenu.GotFocus, AddressOf PolyMenuOpening
                ' Menu actions are chosen by header text in MenuItemClicked, so each header here
                ' must match its Case string exactly.
                Dim Ritem As MenuItem = New MenuItem
                AddHandler Ritem.Click, AddressOf MenuItemClicked
                Ritem.Header = "Remove Paddock"
                polyContextMenu.Items.Add(Ritem)
                Dim item As MenuItem = New MenuItem
                AddHandler item.Click, AddressOf MenuItemClicked
                item.Header = "Remove Paddock Reference"
                polyContextMenu.Items.Add(item)
                ' The colour submenu parent has no Click handler. Only its five children act, and
                ' each sets both the fill and the paddock's ColourGroup.
                Dim FPmenu As MenuItem = New MenuItem
                FPmenu.Header = "Change Paddock Colour"
                Dim Wmenu As MenuItem = New MenuItem
                AddHandler Wmenu.Click, AddressOf MenuItemClicked
                Wmenu.Header = "White"
                FPmenu.Items.Add(Wmenu)
                Dim Rmenu As MenuItem = New MenuItem
                AddHandler Rmenu.Click, AddressOf MenuItemClicked
                Rmenu.Header = "Red"
                FPmenu.Items.Add(Rmenu)
                Dim Bmenu As MenuItem = New MenuItem
                AddHandler Bmenu.Click, AddressOf MenuItemClicked
                Bmenu.Header = "Blue"
                FPmenu.Items.Add(Bmenu)
                Dim Gmenu As MenuItem = New MenuItem
                AddHandler Gmenu.Click, AddressOf MenuItemClicked
                Gmenu.Header = "Green"
                FPmenu.Items.Add(Gmenu)
                Dim Ymenu As MenuItem = New MenuItem
                AddHandler Ymenu.Click, AddressOf MenuItemClicked
                Ymenu.Header = "Yellow"
                FPmenu.Items.Add(Ymenu)
                polyContextMenu.Items.Add(FPmenu)
            Catch exp As Exception
                MsgBox(exp.Message)
            End Try

            'initialize context menu for pois
            Try
                poiContextMenu = New ContextMenu
                Dim Rmenu As MenuItem = New MenuItem
                AddHandler Rmenu.Click, AddressOf MenuItemClicked
                Rmenu.Header = "Remove POI"
                poiContextMenu.Items.Add(Rmenu)
                Dim item As MenuItem = New MenuItem
                AddHandler item.Click, AddressOf MenuItemClicked
                item.Header = "Edit Description"
                poiContextMenu.Items.Add(item)
            Catch exp As Exception
                MsgBox(exp.Message)
            End Try

            'Prop poly menu
            Try
                PropPolyContextMenu = New ContextMenu
                Dim Rmenu As MenuItem = New MenuItem
                AddHandler Rmenu.Click, AddressOf MenuItemClicked
                Rmenu.Header = "Remove Property Perimeter"
                PropPolyContextMenu.Items.Add(Rmenu)
            Catch exp As Exception
                MsgBox(exp.Message)
            End Try

            ClearCanvas()

            LoadProperties()
            ' Raising SelectionChanged here is what loads the first property's map, its site list
            ' and its shapes.
            ComboBox1.SelectedIndex = 0
            ' From here on, slider changes rescale the canvas and the area-unit buttons offer to
            ' convert.
            formloading = False

            LeftOffset = ScrollViewer1.Margin.Left
            TopOffset = ScrollViewer1.Margin.Top

            'Initialize Pointer selected style
            btnpointer.IsChecked = True

        End Sub

        ''' <summary>
        ''' Empties the canvas but keeps CurrentMap. paddockpath is put back because it is needed
        ''' for tracing lines. Clearing the two text boxes raises their TextChanged handlers, which
        ''' set SaveRequired and zero CurrentMap.MapEstArea, so callers that load a map reset
        ''' SaveRequired afterwards.
        ''' </summary>
        Private Sub ClearCanvas()
            MasterCanvas.Children.Clear()
            MasterCanvas.Children.Add(paddockpath)
            Dim brush As New SolidColorBrush(SystemColors.ControlLightColor)
            MasterCanvas.Background = brush
            Dim brush1 As New SolidColorBrush(SystemColors.ControlLightColor)
            ScrollViewer1.Background = brush1
            tbPropImage.Text = ""
            tbPropSize.Text = ""
            ListBox1.ItemsSource = Nothing
            ' Paddock z-order numbering starts again at 1 for the next load.
            zIndex = 1
            Return
        End Sub

        ''' <summary>
        ''' Binds the property picker to the database table, showing PropertyName and using
        ''' PropertyGUID as the selected value that LoadProperty and Button2_Click read back.
        ''' </summary>
        Private Sub LoadProperties()
            Try
                Dim DT As DataTable = dbcls.getProperties
                ' Any exception while detaching the old source, including one from the
                ' SelectionChanged handler this can trigger, is ignored, so the new table is still
                ' bound.
                Try
                    ComboBox1.ItemsSource = Nothing
                Catch exp3 As Exception
                End Try
                ComboBox1.ItemsSource = DT.DefaultView
                ComboBox1.DisplayMemberPath = "PropertyName"
                ComboBox1.SelectedValuePath = "PropertyGUID"
                Try
                    ClearCanvas()
                Catch exp1 As Exception

                End Try
            Catch exp As Exception
                MsgBox(exp.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Fills the canvas from the stored map. The perimeter is loaded before the paddocks
        ''' because LoadMapPoly sets CurrentMap.MapPixelArea, which GetPolyEstArea divides by when
        ''' LoadPolies builds each paddock tooltip. Shapes are loaded only when a map has been saved
        ''' before (MapGUID not empty). An exception anywhere shows a message and skips the rest,
        ''' including the SaveRequired reset.
        ''' </summary>
        Private Sub LoadProperty(ByVal Pguid As Guid)
            Try
                CurrentMap = dbcls.LoadProperty(Pguid)
                If Not IsNothing(CurrentMap) AndAlso _
                       Not IsNothing(CurrentMap.PropertyGUID) AndAlso _
                       CurrentMap.PropertyGUID <> Guid.Empty Then

                    'set the background image
                    tbPropImage.Text = CurrentMap.MapFileName
                    ' The stored file name is turned into an image by ImageSourceConverter. A
                    ' missing or unreadable file throws, and the outer Catch reports it.
                    If tbPropImage.Text.Length > 0 Then
                        Dim ISC As New System.Windows.Media.ImageSourceConverter
                        Dim ib As New ImageBrush()
                        ' Uniform stretch pinned to the top-left keeps the image's corner at
                        ' canvas point (0,0), the origin that all stored shape coordinates are
                        ' measured from.
                        ib.Stretch = Stretch.Uniform
                        ib.AlignmentX = AlignmentX.Left
                        ib.AlignmentY = AlignmentY.Top
                        ib.ImageSource = ISC.ConvertFromString(tbPropImage.Text)
                        MasterCanvas.Background = ib
                    End If
                    'set the property est area
                    If Not IsNothing(CurrentMap.MapEstArea) And CurrentMap.MapEstArea > 0 Then
                        tbPropSize.Text = CurrentMap.MapEstArea.ToString
                    End If
                    'set area units
                    Dim ol As Boolean = formloading
                    formloading = True
                    Try
                        If Not IsNothing(CurrentMap.AreaUnits) Then
                            ' Any stored unit other than exactly "Acres" selects hectares, and a
                            ' missing or unreadable value selects acres.
                            If CurrentMap.AreaUnits = "Acres" Then
                                rbAcres.IsChecked = True
                            Else
                                rbHectares.IsChecked = True
                            End If
                        Else
                            rbAcres.IsChecked = True
                        End If
                    Catch exp As Exception
                        rbAcres.IsChecked = True
                    End Try
                    formloading = ol

                    If CurrentMap.MapGUID <> Guid.Empty Then
                        LoadMapPoly()
                        LoadPolies()
                        LoadPOIs()
                    End If

                Else
                    'Create new map
                    ClearCanvas()
                End If

                'Load property sites
                LoadSites(Pguid)
                ' Loading has set text boxes and unit buttons whose handlers mark the map as
                ' changed, so the flag is cleared once the map matches the database.
                SaveRequired = False

            Catch exp As Exception
                MsgBox(exp.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the perimeter from the stored points. The string Tag "Map" is how SaveProperty,
        ''' ChangeMapPolyLines and ClearPermiterMap find it again. Its pixel area is recomputed here
        ''' and used as the whole-property figure in every paddock estimate.
        ''' </summary>
        Private Sub LoadMapPoly()

            If Not IsNothing(Me.CurrentMap) AndAlso Not IsNothing(Me.CurrentMap.MapPropertyPoly) Then
                Dim mapPoly As New Polygon
                For Each p In Me.CurrentMap.MapPropertyPoly
                    mapPoly.Points.Add(New Point(p.X, p.Y))
                Next
                mapPoly.Tag = "Map"
                mapPoly.ContextMenu = PropPolyContextMenu
                mapPoly.Stroke = New SolidColorBrush(Colors.Yellow)
                mapPoly.StrokeThickness = 5
                Me.CurrentMap.MapPixelArea = GetPolyAreaInPixles(mapPoly.Points)

                MasterCanvas.Children.Add(mapPoly)
                ' 1000 keeps the perimeter line above the paddocks. ChangeMapPolyLines drops it to
                ' -1 while paddocks are being traced.
                Panel.SetZIndex(mapPoly, 1000)

                'Add inverse poly for masking
                ' The mask sits just under the perimeter line (999 vs 1000) and above the
                ' paddocks.
                Dim invPoly As Polygon = CreateInversePoly(mapPoly)
                invPoly.ContextMenu = PropPolyContextMenu
                invPoly.Tag = "InverseMap"
                MasterCanvas.Children.Add(invPoly)
                Panel.SetZIndex(invPoly, 999)
            End If

        End Sub

        ''' <summary>
        ''' The rows' LocationCode is shown and LocationGUID is the value. When a row is dragged,
        ''' GetObjectDataFromPoint turns it into a strPaddockRef.
        ''' </summary>
        Private Sub LoadSites(ByVal propertyGUID As Guid)

            Try
                Dim DT As DataTable = dbcls.GetPropertySites(propertyGUID)
                ListBox1.ItemsSource = DT.DefaultView
                ListBox1.DisplayMemberPath = "LocationCode"
                ListBox1.SelectedValuePath = "LocationGUID"

            Catch exp As Exception
                MsgBox("Failed to load sites for current property: " & exp.Message)
            End Try


        End Sub

        ''' <summary>
        ''' Entries without a POI_Image are skipped. POI_Image holds a colour string that
        ''' ColorConverter turns into the pin fill; it is the same text MasterCanvas_Dropped gets
        ''' from Fill.ToString, so it survives a save and reload.
        ''' </summary>
        Private Sub LoadPOIs()
            If Not IsNothing(CurrentMap) AndAlso Not IsNothing(CurrentMap.MapPOIs) AndAlso CurrentMap.MapPOIs.Length > 0 Then

                'Add POIs
                For Each DBP As dbInteraction.MapPOIs In CurrentMap.MapPOIs
                    If Not IsNothing(DBP.POI_Image) AndAlso DBP.POI_Image.Length > 0 Then
                        Dim poi As New POI
                        poi.POI_X = DBP.POI_X
                        poi.POI_Y = DBP.POI_Y
                        poi.POI_Image = DBP.POI_Image
                        poi.POI_Desc = DBP.POI_Desc
                        poi.POI_Name = DBP.POI_Name
                        Dim poiP As New POI_Pin
                        poiP.Tag = poi
                        poiP.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.ColorConverter.ConvertFromString(DBP.POI_Image))
                        poiP.ToolTip = DBP.POI_Desc
                        poiP.ContextMenu = poiContextMenu
                        ' The plain shadow style. SelectPOI and DeSelectPOI swap between it and
                        ' the glow style on hover.
                        poiP.Style = Me.FindResource("POIShadow")
                        AddHandler poiP.MouseEnter, AddressOf SelectPOI
                        AddHandler poiP.MouseLeave, AddressOf DeSelectPOI
                        ' Pins are placed only through Canvas.Top and Canvas.Left, which
                        ' SaveProperty reads back as POI_Y and POI_X.
                        Canvas.SetTop(poiP, DBP.POI_Y)
                        Canvas.SetLeft(poiP, DBP.POI_X)
                        MasterCanvas.Children.Add(poiP)
                    End If
                Next
                ' Runs after LoadPolies has advanced zIndex, so the pins are numbered above every
                ' paddock just loaded.
                SetPOIsToFront()
            End If
        End Sub

        ''' <summary>
        ''' Each stored polygon becomes a canvas Polygon whose Tag is a Paddock holding the location
        ''' reference, PolyGUID, colour and label anchor that SaveProperty writes back. Paddocks are
        ''' given rising z-indexes in array order, so later entries are drawn on top.
        ''' </summary>
        Private Sub LoadPolies()
            'load polys on map
            If Not IsNothing(CurrentMap) AndAlso Not IsNothing(CurrentMap.MapPolies) AndAlso CurrentMap.MapPolies.Length > 0 Then


                For Each DBP As dbInteraction.MapPolies In CurrentMap.MapPolies

                    If Not IsNothing(DBP.PolyPoints) Then

                        Dim p As New Polygon
                        Dim P_Paddock As New Paddock
                        P_Paddock.PaddockName = DBP.PaddockName
                        P_Paddock.PaddockDesc = DBP.PaddockDesc
                        P_Paddock.PaddockGUID = DBP.PaddockRef
                        P_Paddock.PolyGUID = DBP.PolyGUID
                        P_Paddock.LabelAnchorX = DBP.LabelAnchorX
                        P_Paddock.LabelAnchorY = DBP.LabelAnchorY

                        'Set ToolTip
                        If Not IsNothing(DBP.PaddockDesc) AndAlso DBP.PaddockDesc.Length > 0 Then
                            p.ToolTip = DBP.PaddockDesc
                        Else
                            p.ToolTip = Nothing
                        End If

                        'generate poly
                        For Each DBPP As dbInteraction.PolyPoints In DBP.PolyPoints
                            p.Points.Add(New System.Windows.Point(DBPP.X, DBPP.Y))
                        Next

                        'Set Tooltip est acre area
                        P_Paddock.PolyPixelArea = GetPolyAreaInPixles(p.Points)
                        ' Adding to a Nothing tooltip yields just the estimate text, and a
                        ' description gets the estimate appended with no space, e.g. "North"
                        ' becomes "North(Approx: 12.5 Acres)". The estimate is an empty string
                        ' when there is no perimeter area.
                        p.ToolTip += GetPolyEstArea(P_Paddock.PolyPixelArea)

                        'Set Poly colour
                        If DBP.ColourGroup.Length > 0 Then
                            ' A ColourGroup that ColorConverter cannot parse falls back to white,
                            ' and white is also what is stored back on the next save.
                            Try
                                p.Fill = New SolidColorBrush(ColorConverter.ConvertFromString(DBP.ColourGroup))
                                P_Paddock.ColourGroup = DBP.ColourGroup
                            Catch exp As Exception
                                p.Fill = New SolidColorBrush(Brushes.White.Color)
                                P_Paddock.ColourGroup = Brushes.White.Color.ToString
                            End Try
                        Else
                            p.Fill = New SolidColorBrush(Brushes.White.Color)
                            P_Paddock.ColourGroup = Brushes.White.Color.ToString
                        End If
                        p.Tag = P_Paddock
                        p.Stroke = New SolidColorBrush(Colors.Black)
                        p.StrokeThickness = 3
                        ' A low opacity lets the map image show through. The hover style raises it
                        ' to 0.5.
                        p.Opacity = 0.3
                        ' Needed for location rows to be dropped onto the paddock and reach
                        ' PaddockDropped.
                        p.AllowDrop = True
                        p.ContextMenu = polyContextMenu
                        AddHandler p.MouseEnter, AddressOf SelectPoly
                        AddHandler p.MouseLeave, AddressOf DeSelectPoly
                        AddHandler p.DragEnter, AddressOf PolyDragEnter
                        AddHandler p.DragLeave, AddressOf PolyDragLeave
                        AddHandler p.Drop, AddressOf PaddockDropped
                        MasterCanvas.Children.Add(p)
                        zIndex += 1
                        Panel.SetZIndex(p, zIndex)
                        ' Labels are drawn on the next layout pass, once the polygons have
                        ' rendered geometry to hit-test.
                        LabelsRequired = True
                    End If
                Next

            End If
        End Sub

        ''' <summary>
        ''' Rebuilds CurrentMap from what is on the canvas and hands it to dbcls.SaveMap. A new
        ''' MapGUID is made on the first save. Polygons count only when their exact type is Polygon:
        ''' one with a Paddock tag is saved as a paddock, and one tagged "Map" replaces the
        ''' perimeter points. Pins are saved by their canvas position.
        ''' </summary>
        Private Sub SaveProperty()

            'set slider to 0 to rest poly stoke to relative size
            Slider1.Value = 0

            'set prop guid
            If CurrentMap.MapGUID = Guid.Empty Then
                CurrentMap.MapGUID = Guid.NewGuid()
            End If

            'set prop image name
            CurrentMap.MapFileName = Me.tbPropImage.Text

            'set area units
            If Me.rbHectares.IsChecked Then
                ' Area units are saved from whichever radio button is checked, not from the value
                ' that was loaded.
                CurrentMap.AreaUnits = "Hectares"
            Else
                CurrentMap.AreaUnits = "Acres"
            End If

            'Check map objects
            Dim PoliesToSave As New List(Of Polygon)
            ' Collected first so the arrays below can be sized exactly.
            Dim POIsToSave As New List(Of POI_Pin)

            Dim invisPoly As Polygon

            ' Canvas child order decides the stored order, and LoadPolies later turns that order
            ' into z-order.
            For Each obj In MasterCanvas.Children
                If obj.GetType Is GetType(Polygon) Then
                    'check if its a paddock Poly
                    Dim P_paddock As Paddock = TryCast(TryCast(obj, Polygon).Tag, Paddock)
                    If Not IsNothing(P_paddock) Then
                        'its a prop poly
                        PoliesToSave.Add(obj)
                    Else
                        'Check if its a map poly
                        Try
                            ' The Try around this comparison covers polygons whose Tag cannot be
                            ' compared with a string. The mask, tagged "InverseMap", is not saved;
                            ' it is rebuilt from the perimeter on load.
                            If TryCast(obj, Polygon).Tag = "Map" Then
                                invisPoly = TryCast(obj, Polygon)
                                Me.CurrentMap.MapPropertyPoly = GetPoints(invisPoly.Points, invisPoly)
                            End If
                        Catch exp As Exception
                        End Try
                    End If

                ElseIf obj.GetType Is GetType(POI_Pin) Then
                    POIsToSave.Add(obj)
                End If
            Next

            'set prop polys to save
            'redim array to correct nuber of polys to add
            If PoliesToSave.Count > 0 Then
                ' The arrays are rebuilt from scratch, so paddocks removed from the canvas
                ' disappear from the saved map.
                ReDim Me.CurrentMap.MapPolies(PoliesToSave.Count - 1)
                Dim c As Integer = 0
                'Add MapPolies to the map
                For Each Propp In PoliesToSave
                    'get ref to parent prop paddock
                    Dim P_Paddock As Paddock
                    P_Paddock = Propp.Tag

                    ' Example of the baked-in offset: a point (100,50) on a polygon moved to
                    ' Canvas.Left 20 is stored as (120,50). The label anchor 130 becomes 150,
                    ' because it is measured in the polygon's own coordinates. The polygon itself
                    ' is not changed, so saving again gives the same result.
                    Me.CurrentMap.MapPolies(c).MapGUID = Me.CurrentMap.MapGUID
                    Me.CurrentMap.MapPolies(c).PolyGUID = P_Paddock.PolyGUID
                    Me.CurrentMap.MapPolies(c).PaddockRef = P_Paddock.PaddockGUID
                    Me.CurrentMap.MapPolies(c).PaddockDesc = P_Paddock.PaddockDesc
                    Me.CurrentMap.MapPolies(c).ColourGroup = IIf(IsNothing(P_Paddock.ColourGroup), "", P_Paddock.ColourGroup)
                    Me.CurrentMap.MapPolies(c).PolyPoints = GetPoints(Propp.Points, Propp)
                    ' The label anchor takes the same Move offset as the points.
                    Me.CurrentMap.MapPolies(c).LabelAnchorX = P_Paddock.LabelAnchorX + Me.CurrentMap.MapPolies(c).PolyPoints(0).X - Propp.Points(0).X
                    Me.CurrentMap.MapPolies(c).LabelAnchorY = P_Paddock.LabelAnchorY + Me.CurrentMap.MapPolies(c).PolyPoints(0).Y - Propp.Points(0).Y
                    c += 1
                Next
            Else
                ' The last paddock was removed, so none of the loaded ones is saved again.
                Me.CurrentMap.MapPolies = Nothing
            End If
            ' Pin positions are read straight from Canvas.Left and Canvas.Top, which move mode
            ' updates directly.
            If POIsToSave.Count > 0 Then
                'set POIs to save
                'redim array to correct nuber of POIs to add
                ReDim Me.CurrentMap.MapPOIs(POIsToSave.Count - 1)
                Dim c As Integer = 0
                'Add MapPOIs to the map
                For Each POIPin In POIsToSave
                    Dim P_POI As POI
                    P_POI = POIPin.Tag

                    Me.CurrentMap.MapPOIs(c).MapGUID = Me.CurrentMap.MapGUID
                    Me.CurrentMap.MapPOIs(c).POI_X = Canvas.GetLeft(POIPin)
                    Me.CurrentMap.MapPOIs(c).POI_Y = Canvas.GetTop(POIPin)
                    Me.CurrentMap.MapPOIs(c).POI_Image = P_POI.POI_Image
                    Me.CurrentMap.MapPOIs(c).POI_Name = P_POI.POI_Name
                    Me.CurrentMap.MapPOIs(c).POI_Desc = P_POI.POI_Desc
                    c += 1
                Next
            Else
                Me.CurrentMap.MapPOIs = Nothing
            End If

            ' A failed save leaves the map marked as changed.
            If Me.dbcls.SaveMap(Me.CurrentMap) Then SaveRequired = False
        End Sub

        ''' <summary>
        ''' Converts a polygon's own points to canvas coordinates by adding the Canvas.Left and
        ''' Canvas.Top that move mode gave it. When these attached values were never set they read
        ''' as NaN and are treated as 0. Example: points (10,10),(50,10),(30,40) with Left 5 and Top
        ''' unset become (15,10),(55,10),(35,40).
        ''' </summary>
        Private Function GetPoints(ByVal pc As PointCollection, ByRef poly As Polygon) As dbInteraction.PolyPoints()
            Dim np(pc.Count - 1) As dbInteraction.PolyPoints
            Dim XOffset As Double = 0
            Dim YOffset As Double = 0
            Dim c As Integer = 0

            If Not IsNothing(Canvas.GetLeft(poly)) Then
                If Canvas.GetLeft(poly).ToString <> "NaN" Then
                    XOffset = Canvas.GetLeft(poly)
                End If
            End If
            If Not IsNothing(Canvas.GetTop(poly)) Then
                If Canvas.GetTop(poly).ToString <> "NaN" Then
                    YOffset = Canvas.GetTop(poly)
                End If
            End If

            ' One output point per input point, so an empty collection gives an empty array.
            For c = 0 To pc.Count - 1
                np(c).X = pc(c).X + XOffset
                np(c).Y = pc(c).Y + YOffset
            Next

            Return np
        End Function

        ''' <summary>
        ''' Offers to save the map being left (Yes or No, no Cancel), then clears the canvas, resets
        ''' zoom and loads the newly selected property. Column 0 of the selected row is passed as
        ''' the property GUID. The window returns to pointer mode afterwards.
        ''' </summary>
        Private Sub ComboBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ComboBox1.SelectionChanged
            ' No prompt during window load, when the first property is selected automatically.
            If Not formloading AndAlso SaveRequired Then
                Dim Result As MsgBoxResult = MsgBox("Would you like to save any changes you have made to the current map?", MsgBoxStyle.YesNo, "Save Changes?")
                If Result = MsgBoxResult.Yes Then
                    SaveProperty()
                End If
            End If

            ClearCanvas()
            ' Zoom is reset before loading so new shapes get stroke widths for scale 1.
            Slider1.Value = 1

            Dim Drv As DataRowView = e.AddedItems(0)
            LoadProperty(Drv(0))

            btnpointer.IsChecked = True
        End Sub

        ''' <summary>
        ''' Finds the "Map" polygon among the canvas children. While paddocks are traced, it is
        ''' thinned to 1 and sent to z -1, so clicks inside the property reach the canvas and the
        ''' paddocks instead of the perimeter. Otherwise it is restored to width 5 at z 1000. The
        ''' mask polygon is not changed.
        ''' </summary>
        Private Sub ChangeMapPolyLines(ByVal MappingPaddocks As Boolean)
            'find map poly
            Dim MapP As Polygon = Nothing
            ' A Tag that cannot be compared with "Map" throws, and the Try lets the search go on
            ' to the next child.
            For Each obj In MasterCanvas.Children
                Try
                    If obj.GetType Is GetType(Polygon) Then
                        Dim P As Polygon = obj
                        'check if its a paddock Poly
                        Dim P_paddock As Paddock = TryCast(P.Tag, Paddock)
                        If IsNothing(P_paddock) Then
                            If P.Tag = "Map" Then
                                MapP = P
                            End If
                        End If
                    End If
                Catch exp As Exception
                    'Ignore, this is only used if not activelly mapping paddocks. 
                    'we ignore any errors because this function runs almost all the time but is only required when not mapping
                End Try
            Next
            'change lines
            If Not IsNothing(MapP) Then
                If MappingPaddocks Then
                    MapP.Stroke = New SolidColorBrush(Colors.Yellow)
                    MapP.StrokeThickness = 1
                    Panel.SetZIndex(MapP, -1)
                Else
                    MapP.Stroke = New SolidColorBrush(Colors.Yellow)
                    MapP.StrokeThickness = 5
                    Panel.SetZIndex(MapP, 1000)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Loads a chosen image file as the canvas background. Setting tbPropImage raises its
        ''' TextChanged handler, which marks the map as changed. The flag is also set when the
        ''' dialog returns no file name; only a failed image load leaves it untouched.
        ''' </summary>
        Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button1.Click
            ofd.ShowDialog()
            If ofd.FileName.Length > 0 Then
                Try
                    Dim ISC As New System.Windows.Media.ImageSourceConverter
                    Dim ib As New ImageBrush()
                    ib.Stretch = Stretch.Uniform
                    ib.AlignmentX = AlignmentX.Left
                    ib.AlignmentY = AlignmentY.Top
                    ib.ImageSource = ISC.ConvertFromString(ofd.FileName)
                    MasterCanvas.Background = ib
                    tbPropImage.Text = ofd.FileName
                Catch exp As Exception
                    ' A file that is not an image keeps the previous background and changes nothing.
                    MsgBox("Failed to load the map image: " & exp.Message)
                    Exit Sub
                End Try
            End If
            SaveRequired = True
        End Sub

        ''' <summary>
        ''' Every mode button clears the other mode flags, so only one mode drives the mouse
        ''' handlers. Paddock tracing also pushes the perimeter under everything until the button is
        ''' unchecked.
        ''' </summary>
        Private Sub btnMap_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMap.Checked
            _mapping = True
            _nav = False
            _moving = False
            _pointer = False
            _propmapping = False
            _MovingLabels = False
            AddingPOI = False
            MasterCanvas.Cursor = Cursors.Cross

            ChangeMapPolyLines(True)

        End Sub

        ''' <summary>
        ''' Switches to move mode at zoom 1. The zoom handler is called directly so the canvas scale
        ''' and stroke widths follow the new slider value.
        ''' </summary>
        Private Sub btnHand_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHand.Checked

            'Ensure we are in normal viewing mode
            If Slider1.Value <> 1 Then
                Slider1.Value = 1
                Slider1_ValueChanged(Nothing, Nothing)
            End If

            _moving = True
            _mapping = False
            _nav = False
            _pointer = False
            _propmapping = False
            _MovingLabels = False
            AddingPOI = False
            MasterCanvas.Cursor = Cursors.Hand

        End Sub

        Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnSave.Click
            SaveProperty()
        End Sub

        ''' <summary>
        ''' Ignored while the window loads. SetupPaddocks_Loaded checks this button again after
        ''' formloading is cleared.
        ''' </summary>
        Private Sub btnpointer_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnpointer.Checked
            If Not formloading Then
                _pointer = True
                _mapping = False
                _moving = False
                _nav = False
                _propmapping = False
                _MovingLabels = False
                AddingPOI = False
                MasterCanvas.Cursor = Cursors.Arrow
            End If
        End Sub

        Private Sub btnNav_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnNav.Checked
            _mapping = False
            _moving = False
            _nav = True
            _pointer = False
            _propmapping = False
            _MovingLabels = False
            AddingPOI = False
            MasterCanvas.Cursor = Cursors.ScrollAll
        End Sub

        ''' <summary>
        ''' Discards unsaved edits by reloading the selected property from the database, and
        ''' LoadProperty then clears SaveRequired.
        ''' </summary>
        Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClear.Click
            ClearCanvas()
            LoadProperty(Me.ComboBox1.SelectedValue)
        End Sub

        ''' <summary>
        ''' The pointer button is checked before AddingPOI is set, because btnpointer_Checked clears
        ''' AddingPOI. Setting the flag afterwards keeps it in force while the palette popup is
        ''' open.
        ''' </summary>
        Private Sub btnPOI_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPOI.Click
            btnpointer.IsChecked = True
            TogglePopup()
            AddingPOI = True
        End Sub

        ''' <summary>
        ''' Only one perimeter is allowed. When one exists, tracing starts only after the user
        ''' agrees to clear it, and any other answer returns to pointer mode. The check reads
        ''' CurrentMap, so a property must be loaded.
        ''' </summary>
        Private Sub btnPropMap_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnPropMap.Checked

            'Check if current data contains a prop permiter
            If Not IsNothing(CurrentMap.MapPropertyPoly) Then
                'ask if the User wants to reset it
                Dim Result As MsgBoxResult = MsgBox("There is already a property permiter defined for this property, in order to map the property permiter again the existing permiter map will need to be cleared. Do you want to clear the " & _
                                                     "existing property permiter and add a new one?", MsgBoxStyle.YesNoCancel, "Confirm Property Permimeter Removal")
                If Result <> MsgBoxResult.Yes Then
                    'restore pointer mode and abort
                    btnpointer.IsChecked = True
                    Exit Sub
                Else
                    ClearPermiterMap()
                    'Continue
                End If
            End If

            _mapping = False
            _nav = False
            _moving = False
            _pointer = False
            _propmapping = True
            AddingPOI = False
            MasterCanvas.Cursor = Cursors.Cross
        End Sub

        ''' <summary>
        ''' Switches to label moving. AddPolyLabels rebuilds the labels so that they become
        ''' hit-testable, since IsHitTestVisible copies _MovingLabels when each label is created.
        ''' </summary>
        Private Sub btnHand2_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnHand2.Checked

            'Ensure we are in normal viewing mode
            If Slider1.Value <> 1 Then
                Slider1.Value = 1
                Slider1_ValueChanged(Nothing, Nothing)
            End If

            _moving = False
            _mapping = False
            _nav = False
            _pointer = False
            _propmapping = False
            _MovingLabels = True
            AddingPOI = False
            AddPolyLabels()
            MasterCanvas.Cursor = Cursors.Hand
        End Sub

        ''' <summary>
        ''' Restores the perimeter to its normal width and top z-order when paddock tracing ends.
        ''' </summary>
        Private Sub btnMap_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnMap.Unchecked

            ChangeMapPolyLines(False)

        End Sub

        ''' <summary>
        ''' A Popup stays where it was opened when the window moves, so the POI palette is closed
        ''' instead.
        ''' </summary>
        Private Sub SetupPaddocks_LocationChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Popup1.IsOpen = False
        End Sub

        ''' <summary>
        ''' A drag released back over the palette ends the drag and removes the drag image.
        ''' </summary>
        Private Sub Popup1_Drop(ByVal sender As System.Object, ByVal e As System.Windows.DragEventArgs) Handles Popup1.Drop
            RemoveAdorner()
            DragStarted = False
            DragObjectIsImage = False
        End Sub

        Private Sub TogglePopup()
            If Popup1.IsOpen Then
                Popup1.IsOpen = False
            Else
                Popup1.IsOpen = True
            End If
        End Sub

        Private Sub POI_ItemMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            Dim LB As ListBoxItem = TryCast(sender, ListBoxItem)
            LB.Background = New SolidColorBrush(Colors.LightGray)
        End Sub

        Private Sub POI_ItemMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            Dim LB As ListBoxItem = TryCast(sender, ListBoxItem)
            LB.Background = New SolidColorBrush(Colors.White)
        End Sub

        ''' <summary>
        ''' Starts dragging a POI from the palette list. The payload is the palette's ListBoxItem,
        ''' which MasterCanvas_Dropped reads by type. The drag image uses the POIShadow style so it
        ''' looks like a pin. DoDragDrop blocks until the drop or cancel, and the drop handlers then
        ''' clear DragStarted and the drag image.
        ''' </summary>
        Public Overridable Sub POI_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

            'Determine the ListBox related to the MouseDown event.
            dragSource = CType(sender, ListBox)
            ' Create a UIElement to pass to the adorner.
            Dim source As New UIElement()

            ' Get the Data object from the point on the list.  GetObjectDataFromPoint returns 
            '     both the UIElement which represents the object in the ListBox and the object
            '     itself.
            ' 
            Dim o As Object = GetObjectDataFromPoint(dragSource, e.GetPosition(dragSource), source)
            Dim LVI As Object = GetLVIObjectFromPoint(dragSource, e.GetPosition(dragSource), source)

            ' A press on an empty part of the list returns Nothing and starts no drag.
            If o IsNot Nothing Then
                ' Remove the current adorner.
                RemoveAdorner()
                'Create the Adorner on a UIElement(MasterGrid) so that we can drag the Adorner across the whole window.
                'May have to modify element if the window content changes.
                Dim pStyle As Style = CType(FindResource("POIShadow"), Style)
                Me.dragAdorner = New AdornerDragDrop(MasterGrid, source, o, pStyle)

                'Adds the adorner to the adorner layer for the grid we need to drag.
                AdornerLayer.GetAdornerLayer(MasterGrid).Add(Me.dragAdorner)

                'Updates the location of the adorner.
                Me.dragAdorner.UpdatePOIPosition(e.GetPosition(MasterGrid))
                DragStarted = True
                DragObjectIsImage = True
                dragSource.SelectedItem = LVI
                DragDrop.DoDragDrop(dragSource, o, DragDropEffects.Link)
            End If
        End Sub

        ''' <summary>
        ''' Builds the grey mask: a rectangle the size of the canvas, back to the origin, then the
        ''' perimeter points and back to the origin again. Polygon uses the EvenOdd fill rule by
        ''' default, so the perimeter's inside is covered twice and left unfilled, leaving only the
        ''' area outside the property shaded. The rectangle uses the canvas size at the moment of
        ''' creation.
        ''' </summary>
        Private Function CreateInversePoly(ByVal p As Polygon) As Polygon
            Dim PInver As New Polygon
            PInver.Points.Add(New Point(0, 0))
            PInver.Points.Add(New Point(0, MasterCanvas.ActualHeight))
            PInver.Points.Add(New Point(MasterCanvas.ActualWidth, MasterCanvas.ActualHeight))
            PInver.Points.Add(New Point(MasterCanvas.ActualWidth, 0))
            PInver.Points.Add(New Point(0, 0))
            For Each pnt In p.Points
                PInver.Points.Add(pnt)
            Next
            PInver.Points.Add(New Point(0, 0))
            ' No stroke is set, so the connecting edges to the origin are not drawn.
            PInver.Fill = New SolidColorBrush(Brushes.Gray.Color)
            PInver.Opacity = 0.75
            Return PInver
        End Function

        ''' <summary>
        ''' Removes both the "Map" and "InverseMap" polygons and clears the stored perimeter and its
        ''' pixel area. With MapPixelArea at 0, GetPolyEstArea returns an empty string until a new
        ''' perimeter is traced. Existing paddock tooltips are left as they are, and callers decide
        ''' whether to mark the map as changed.
        ''' </summary>
        Private Sub ClearPermiterMap()

            'find map poly
            Dim MapInvP As Polygon = Nothing
            Dim MapP As Polygon = Nothing
            For Each obj In MasterCanvas.Children
                Try
                    If obj.GetType Is GetType(Polygon) Then
                        Dim P As Polygon = obj
                        'check if its a paddock Poly
                        Dim P_paddock As Paddock = TryCast(P.Tag, Paddock)
                        If IsNothing(P_paddock) Then
                            If P.Tag = "Map" Then
                                MapP = P
                            ElseIf P.Tag = "InverseMap" Then
                                MapInvP = P
                            End If
                        End If
                    End If
                Catch exp As Exception
                    'Ignore, the tag of a poly may not be comparable
                End Try
            Next
            'remove polys
            If Not IsNothing(MapP) Then
                MasterCanvas.Children.Remove(MapP)
            End If
            If Not IsNothing(MapInvP) Then
                MasterCanvas.Children.Remove(MapInvP)
            End If

            Me.CurrentMap.MapPropertyPoly = Nothing
            Me.CurrentMap.MapPixelArea = 0
        End Sub

        ''' <summary>
        ''' Starts a label drag in label moving mode. The mouse position at press time is kept in
        ''' XOffset and YOffset, so moves and release measure displacement from it.
        ''' </summary>
        Private Sub SelectTextLayer(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
            If _MovingLabels Then
                Dim p As WPFShapeTextDecoration.TextShapeDecoration = TryCast(e.Source, WPFShapeTextDecoration.TextShapeDecoration)
                If Not IsNothing(p) Then
                    _movingstartedLabel = True
                    _movingLabel = p
                    XOffset = e.GetPosition(MasterCanvas).X
                    YOffset = e.GetPosition(MasterCanvas).Y
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handled at window level as a tunnelling event, so it runs before any shape sees the
        ''' click. The POI palette is closed unless the click is on a pin inside a list item. Only
        ''' clicks whose source is exactly a Canvas, Path, Polygon or POI_Pin go on to the mode
        ''' logic.
        ''' </summary>
        Private Sub SetupPaddocks_PreviewMouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonDown

            'close tag select popup if not clicking on an tag
            If e.Source.GetType IsNot GetType(POI_Pin) Then
                Popup1.IsOpen = False
            Else
                Dim LV As ListBoxItem = TryCast(TryCast(e.Source, POI_Pin).Parent, ListBoxItem)
                If Not IsNothing(LV) Then
                    If LV.GetType IsNot GetType(ListBoxItem) Then
                        'close popup
                        Popup1.IsOpen = False
                    End If
                Else
                    Popup1.IsOpen = False
                End If
            End If

            'Check if the source of the object is a canvas (background, poly or path
            If e.Source.GetType Is GetType(Canvas) Or e.Source.GetType Is GetType(Path) Or e.Source.GetType Is GetType(Polygon) Or e.Source.GetType Is GetType(POI_Pin) Then

                'check if in mapping polies and press / release
                If _mapping Then
                    ' GetPosition relative to MasterCanvas undoes the zoom LayoutTransform, so
                    ' traced points are stored in unscaled canvas units.
                    _mappingstarted = True
                    Dim tlp As Point = e.GetPosition(MasterCanvas)

                    'check if already mapping inside or at the end of polygon
                    If Not IsNothing(link) Then

                        'if mapping first poly, 
                        If _NewPoly.Length > 1 Then
                            'check if mapping third point or later and if end of final line is within 5 pixles of the start of the first line
                            If link.EndPoint.X <= _NewPoly(0).StartPoint.X + 5 And link.EndPoint.X >= _NewPoly(0).StartPoint.X - 5 Then
                                ' An outline closes when the rubber-band end, which follows the
                                ' mouse, lies within 5 units of the first point on both axes. With
                                ' a first point at (100,100), a click at (104,97) closes it and a
                                ' click at (106,100) adds another point.
                                If link.EndPoint.Y <= _NewPoly(0).StartPoint.Y + 5 And link.EndPoint.Y >= _NewPoly(0).StartPoint.Y - 5 Then
                                    'If so, mapping finished
                                    link.EndPoint = _NewPoly(0).StartPoint 'move last point to tart of first line
                                    ' The last segment is snapped exactly onto the first point
                                    ' before the point list is built.
                                    _NewPoly(_NewPoly.Length - 1) = link
                                    'remove lines
                                    rack.Children.Clear()
                                    'Create polygon from _NewPoly
                                    Dim c As Integer = 0
                                    Dim NewPoly As New Polygon
                                    ' Points come from the first segment's two ends, each middle
                                    ' segment's end and the last segment's start. The last start
                                    ' equals the previous end, so the list ends with a repeated
                                    ' vertex; GetPolyAreaInPixles skips the final entry for that
                                    ' reason. For segments A-B, B-C and C-A the points are A, B,
                                    ' C, C.
                                    For Each l In _NewPoly
                                        If c = 0 Then
                                            'First Line, add start and end
                                            NewPoly.Points.Add(New Point(l.StartPoint.X, l.StartPoint.Y))
                                            NewPoly.Points.Add(New Point(l.EndPoint.X, l.EndPoint.Y))
                                        ElseIf c = _NewPoly.Length - 1 Then
                                            'Last Line, add only start point (and end point
                                            NewPoly.Points.Add(New Point(l.StartPoint.X, l.StartPoint.Y))
                                        Else
                                            'intermediary line, add the end point only
                                            NewPoly.Points.Add(New Point(l.EndPoint.X, l.EndPoint.Y))
                                        End If
                                        c += 1
                                    Next
                                    'Add Paddock object
                                    Dim NewPaddock As New Paddock
                                    ' A new paddock has no name or location, so it gets no label
                                    ' until a location is dropped on it. Its PolyGUID is what
                                    ' identifies it when saved.
                                    NewPaddock.PaddockName = ""
                                    NewPaddock.PaddockGUID = Guid.Empty
                                    NewPaddock.PolyGUID = Guid.NewGuid
                                    NewPaddock.ColourGroup = Brushes.White.Color.ToString
                                    NewPoly.Tag = NewPaddock
                                    NewPaddock.PolyPixelArea = GetPolyAreaInPixles(NewPoly.Points)
                                    ' The tooltip starts as Nothing, so it becomes only the area
                                    ' estimate.
                                    NewPoly.ToolTip += GetPolyEstArea(NewPaddock.PolyPixelArea)
                                    'Add new poly
                                    NewPoly.Fill = New SolidColorBrush(Brushes.White.Color)
                                    NewPoly.Stroke = New SolidColorBrush(Colors.Black)
                                    ' Divided by the zoom so the outline shows about 3 pixels wide
                                    ' on screen, matching what Slider1_ValueChanged gives the
                                    ' other paddocks.
                                    NewPoly.StrokeThickness = 3 / Slider1.Value
                                    NewPoly.Opacity = 0.3
                                    NewPoly.ContextMenu = polyContextMenu
                                    AddHandler NewPoly.MouseEnter, AddressOf SelectPoly
                                    AddHandler NewPoly.MouseLeave, AddressOf DeSelectPoly
                                    AddHandler NewPoly.DragEnter, AddressOf PolyDragEnter
                                    AddHandler NewPoly.DragLeave, AddressOf PolyDragLeave
                                    AddHandler NewPoly.Drop, AddressOf PaddockDropped
                                    MasterCanvas.Children.Add(NewPoly)
                                    ' Raises the new paddock above the others and then renumbers
                                    ' the pins above it.
                                    UpdatePolyZindex(NewPoly)
                                    LabelsRequired = True

                                    'Ready to create next poly
                                    _mappingstarted = False
                                    ' Tracing state is reset but mapping mode stays on, so the
                                    ' next click starts a new outline.
                                    ReDim _NewPoly(0)
                                    link = Nothing
                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        End If

                        'Test for new line placment
                        Dim testLink As New LineGeometry
                        ' A candidate segment from the last placed point to the click is tested
                        ' against earlier segments. When it would cross one, the click is ignored
                        ' and the rubber band keeps following the mouse.
                        testLink.StartPoint = link.StartPoint
                        testLink.EndPoint = e.GetPosition(MasterCanvas)
                        ' Closing clicks never get here, because the closure test returns first;
                        ' otherwise the closing segment would always touch the first segment.
                        If Not LineCollisionDetected(testLink) Then
                            'no collision so go ahead and add new line
                            link.EndPoint = e.GetPosition(MasterCanvas)
                            _NewPoly(_NewPoly.Length - 1) = link
                            'create array size 1 new in the event of muliti point mapping 
                            ReDim Preserve _NewPoly(_NewPoly.Length)
                            ' The click point becomes the start of the next rubber-band segment,
                            ' and the array gains one empty slot for it.
                            link = New LineGeometry(tlp, tlp)
                            rack.Children.Add(link)
                            ' Keeps the traced lines drawn above the paddocks.
                            UpdatePShapeZindex(paddockpath)
                            e.Handled = True
                        End If

                    Else
                        'Mapping FIRST point
                        link = New LineGeometry(tlp, tlp)
                        ' The first click places only a zero-length rubber band. Nothing is
                        ' committed until the second click.
                        rack.Children.Add(link)
                        UpdatePShapeZindex(paddockpath)
                        e.Handled = True
                    End If
                    SaveRequired = True

                    'Check if we are mapping the propoerty perimeter
                ElseIf _propmapping Then
                    ' Perimeter tracing closes the same way as paddock tracing but does no
                    ' crossing test. The finished polygon is tagged "Map", its pixel area becomes
                    ' the whole-property figure, a mask is added, and the window returns to
                    ' pointer mode.
                    _propmappingstarted = True
                    Dim tlp As Point = e.GetPosition(MasterCanvas)

                    'check if already mapping inside or at the end of polygon
                    If Not IsNothing(link) Then

                        'if mapping first poly, 
                        If _NewPoly.Length > 1 Then
                            'check if mapping third point or later and if end of final line is within 5 pixles of the start of the first line
                            If link.EndPoint.X <= _NewPoly(0).StartPoint.X + 5 And link.EndPoint.X >= _NewPoly(0).StartPoint.X - 5 Then
                                If link.EndPoint.Y <= _NewPoly(0).StartPoint.Y + 5 And link.EndPoint.Y >= _NewPoly(0).StartPoint.Y - 5 Then
                                    'If so, mapping finished
                                    link.EndPoint = _NewPoly(0).StartPoint 'move last point to tart of first line
                                    _NewPoly(_NewPoly.Length - 1) = link
                                    'remove lines
                                    rack.Children.Clear()
                                    'Create polygon from _NewPoly
                                    Dim c As Integer = 0
                                    Dim NewPoly As New Polygon
                                    ' The first point is repeated at the end instead of using the
                                    ' last segment's start, so the list again ends with a vertex
                                    ' equal to an earlier one, as GetPolyAreaInPixles expects.
                                    Dim initStartPoint As Point
                                    For Each l In _NewPoly
                                        If c = 0 Then
                                            'First Line, add start and end
                                            NewPoly.Points.Add(New Point(l.StartPoint.X, l.StartPoint.Y))
                                            NewPoly.Points.Add(New Point(l.EndPoint.X, l.EndPoint.Y))
                                            initStartPoint = New Point(l.StartPoint.X, l.StartPoint.Y)
                                        ElseIf c = _NewPoly.Length - 1 Then
                                            'Last Line: the end point of the last polyline and the start point of the first line must be the same or this end is not closed.
                                            'Otherwise weird results will be shown, therefore the poly is auto closed by adding the start point of the first line.
                                            NewPoly.Points.Add(initStartPoint)
                                        Else
                                            'intermediary line, add the end point only
                                            NewPoly.Points.Add(New Point(l.EndPoint.X, l.EndPoint.Y))
                                        End If
                                        c += 1
                                    Next
                                    NewPoly.Tag = "Map"
                                    NewPoly.ContextMenu = PropPolyContextMenu
                                    ' Existing paddock tooltips are not refreshed here. They pick
                                    ' up the new figure when RecalculatePaddockSizes next runs.
                                    Me.CurrentMap.MapPixelArea = GetPolyAreaInPixles(NewPoly.Points)
                                    'Add new poly
                                    NewPoly.Stroke = New SolidColorBrush(Colors.Yellow)
                                    NewPoly.StrokeThickness = 5
                                    MasterCanvas.Children.Add(NewPoly)
                                    Panel.SetZIndex(NewPoly, 1000)

                                    'Ready to create next poly
                                    _propmappingstarted = False
                                    ReDim _NewPoly(0)
                                    link = Nothing

                                    'Add Inverse Poly
                                    Dim invPoly As Polygon = CreateInversePoly(NewPoly)
                                    ' The mask shares the perimeter's context menu, so a
                                    ' right-click outside the property can also remove the
                                    ' perimeter.
                                    invPoly.Tag = "InverseMap"
                                    invPoly.ContextMenu = PropPolyContextMenu
                                    MasterCanvas.Children.Add(invPoly)
                                    Panel.SetZIndex(invPoly, 999)

                                    'Reset mapper to pointer mode
                                    btnpointer.IsChecked = True

                                    e.Handled = True
                                    Exit Sub
                                End If
                            End If
                        End If
                        ' Every click that does not close the outline commits the current segment,
                        ' whether or not it crosses an earlier one.
                        link.EndPoint = e.GetPosition(MasterCanvas)
                        _NewPoly(_NewPoly.Length - 1) = link
                        'create array size 1 new in the event of muliti point mapping 
                        ReDim Preserve _NewPoly(_NewPoly.Length)
                        link = New LineGeometry(tlp, tlp)
                        rack.Children.Add(link)
                        UpdatePShapeZindex(paddockpath)
                        e.Handled = True
                    Else
                        'Mapping FIRST point
                        link = New LineGeometry(tlp, tlp)
                        rack.Children.Add(link)
                        UpdatePShapeZindex(paddockpath)
                        e.Handled = True
                    End If
                    SaveRequired = True

                    'else, check if in moving poly mode
                ElseIf _moving Then
                    'check source and select object if Polygon or Pin
                    If e.Source.GetType Is GetType(Polygon) Then
                        'check if its a paddock Poly
                        Dim P As Polygon = TryCast(e.Source, Polygon)
                        ' Only paddock polygons can be moved. The perimeter and the mask have
                        ' string tags and are skipped.
                        Dim P_paddock As Paddock = TryCast(P.Tag, Paddock)
                        If Not IsNothing(P_paddock) Then
                            MovingPoly = e.Source
                            _movingstarted = True
                            ' The grab point is taken in the polygon's own coordinates, so Left =
                            ' canvas X minus grab X leaves the polygon where it is. For an unmoved
                            ' polygon clicked at canvas (200,150), the grab point is also
                            ' (200,150) and Left becomes 0. After an earlier move to Left 30, the
                            ' grab point is (170,150) and Left stays 30.
                            XOffset = e.GetPosition(MovingPoly).X
                            YOffset = e.GetPosition(MovingPoly).Y
                            Canvas.SetLeft(MovingPoly, e.GetPosition(MasterCanvas).X - XOffset)
                            Canvas.SetTop(MovingPoly, e.GetPosition(MasterCanvas).Y - YOffset)
                            UpdatePolyZindex(MovingPoly)
                        End If
                    ElseIf e.Source.GetType Is GetType(POI_Pin) Then
                        MovingPOI = e.Source
                        _movingstarted = True
                        XOffset = e.GetPosition(MovingPOI).X
                        YOffset = e.GetPosition(MovingPOI).Y + 12
                        Canvas.SetLeft(MovingPOI, e.GetPosition(MasterCanvas).X - XOffset)
                        Canvas.SetTop(MovingPOI, e.GetPosition(MasterCanvas).Y - YOffset)
                    End If
                    ' Set on every press in move mode, even one that hits no movable shape.
                    SaveRequired = True

                    'otherwise check if in Navigating Mode
                ElseIf _nav Then
                    ' Mouse position and scroll offsets are captured so that mouse moves scroll
                    ' relative to the start of the drag.
                    _navstarted = True
                    XOffset = e.GetPosition(ScrollViewer1).X
                    YOffset = e.GetPosition(ScrollViewer1).Y
                    _navStartX = Me.ScrollViewer1.HorizontalOffset
                    _navStartY = Me.ScrollViewer1.VerticalOffset


                    'else check if in selecting Mode and selecting a polygon and bring selected polygons to the front
                ElseIf _pointer And e.Source.GetType Is GetType(Polygon) Then
                    ' In pointer mode a clicked polygon is raised. The perimeter (1000) and the
                    ' mask (999) keep their values while zIndex is lower, because UpdatePolyZindex
                    ' only raises shapes below it.
                    ActivePoly = e.Source
                    UpdatePolyZindex(ActivePoly)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Continues whichever press-started action is active. The rubber band follows the mouse,
        ''' and dragged shapes follow the grab offset. A grabbed label is shown displaced through a
        ''' render transform only; its anchor changes on release. Navigation scrolls opposite to the
        ''' mouse.
        ''' </summary>
        Private Sub SetupPaddocks_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.PreviewMouseMove
            If _mapping AndAlso _mappingstarted Then

                'Draw active line
                link.EndPoint = e.GetPosition(MasterCanvas)
                e.Handled = True

            ElseIf _propmapping AndAlso _propmappingstarted Then

                'Draw active line
                link.EndPoint = e.GetPosition(MasterCanvas)
                e.Handled = True

            ElseIf _moving AndAlso _movingstarted Then

                If Not IsNothing(MovingPoly) Then
                    'Set the center point of the polygon as the mouse point
                    Canvas.SetLeft(MovingPoly, e.GetPosition(MasterCanvas).X - XOffset)
                    Canvas.SetTop(MovingPoly, e.GetPosition(MasterCanvas).Y - YOffset)
                ElseIf Not IsNothing(MovingPOI) Then
                    'Set the bottom point of the pin as the mouse point
                    Canvas.SetLeft(MovingPOI, e.GetPosition(MasterCanvas).X - XOffset)
                    Canvas.SetTop(MovingPOI, e.GetPosition(MasterCanvas).Y - YOffset)
                End If

            ElseIf _MovingLabels AndAlso _movingstartedLabel Then

                Dim mlp As New Point()
                If IsNothing(_movingLabel) Then

                    Exit Sub
                Else
                    mlp.X = e.GetPosition(MasterCanvas).X - XOffset
                    mlp.Y = e.GetPosition(MasterCanvas).Y - YOffset
                    ' The anchor is not touched until mouse-up, so an interrupted drag leaves the
                    ' label where it was.
                    _movingLabel.RenderTransform = (New TranslateTransform(mlp.X, mlp.Y))
                End If

            ElseIf _nav AndAlso _navstarted Then
                Dim x As Double = 0
                Dim y As Double = 0
                ' Dragging right scrolls left. With a start offset of 300, a start X of 100 and
                ' the mouse at 140, the new offset is -(140-100)+300 = 260.
                x = (e.GetPosition(ScrollViewer1).X - XOffset) * -1
                y = (e.GetPosition(ScrollViewer1).Y - YOffset) * -1
                x += _navStartX
                y += _navStartY
                ScrollViewer1.ScrollToHorizontalOffset(x)
                ScrollViewer1.ScrollToVerticalOffset(y)

            ElseIf _pointer And DragStarted Then
                If DragObjectIsImage Then
                    Me.dragAdorner.UpdatePOIPosition(e.GetPosition(MasterGrid))
                Else
                    Me.dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Commits drags. Moved shapes keep their final Canvas.Left and Canvas.Top. A dropped
        ''' label's anchor moves by the drag distance: an anchor of (120,80) pressed at (300,200)
        ''' and released at (330,190) becomes (150,70). The new anchor is also stored on the
        ''' Paddock, so later label rebuilds and saves keep it.
        ''' </summary>
        Private Sub SetupPaddocks_PreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.PreviewMouseLeftButtonUp
            If _moving AndAlso _movingstarted Then
                If Not IsNothing(MovingPoly) Then
                    'Set the center point of the polygon as the mouse point
                    Canvas.SetLeft(MovingPoly, e.GetPosition(MasterCanvas).X - XOffset)
                    Canvas.SetTop(MovingPoly, e.GetPosition(MasterCanvas).Y - YOffset)
                    XOffset = 0
                    YOffset = 0
                    MovingPoly = Nothing
                    _movingstarted = False
                ElseIf Not IsNothing(MovingPOI) Then
                    'Set the bottom point of the pin as the mouse point
                    Canvas.SetLeft(MovingPOI, e.GetPosition(MasterCanvas).X - XOffset)
                    Canvas.SetTop(MovingPOI, e.GetPosition(MasterCanvas).Y - YOffset)
                    XOffset = 0
                    YOffset = 0
                    MovingPOI = Nothing
                    _movingstarted = False
                End If
                SaveRequired = True
            ElseIf _MovingLabels AndAlso _movingstartedLabel Then


                Dim mlp As New Point()
                If IsNothing(_movingLabel) Then
                    Exit Sub
                Else
                    mlp.X = e.GetPosition(MasterCanvas).X - XOffset
                    mlp.Y = e.GetPosition(MasterCanvas).Y - YOffset
                    ' The anchor is an attached value on the polygon the label decorates, so the
                    ' label is re-anchored by writing it back there.
                    Dim p As Point = WPFShapeTextDecoration.TextShapeDecoration.GetAnchor(_movingLabel.AdornedElement)
                    p.X += mlp.X
                    p.Y += mlp.Y
                    WPFShapeTextDecoration.TextShapeDecoration.SetAnchor(_movingLabel.AdornedElement, p)
                    ' The temporary drag transform is removed once the anchor itself holds the new
                    ' position.
                    _movingLabel.RenderTransform = Transform.Identity
                    _movingLabel.InvalidateVisual()
                    'Update Poly Label placement
                    Dim Shp As Polygon = TryCast(_movingLabel.AdornedElement, Polygon)
                    If Not IsNothing(Shp) Then
                        Dim pad As Paddock = Shp.Tag
                        pad.LabelAnchorX = p.X
                        pad.LabelAnchorY = p.Y
                    End If

                    _movingstartedLabel = False
                    _movingLabel = Nothing
                    SaveRequired = True
                End If

            ElseIf _navstarted Then
                ' Any navigation drag ends here, whatever the current mode.
                XOffset = 0
                YOffset = 0
                _navstarted = False
            ElseIf _pointer Then
                ' In pointer mode, any release ends a list drag and removes its drag image.
                RemoveAdorner()
                DragStarted = False
                DragObjectIsImage = False
            End If

        End Sub

        ''' <summary>
        ''' Right-click cancels an outline being traced and drops its segments. In navigation mode
        ''' it sets the zoom slider to 0. Otherwise it records the polygon or pin under the mouse,
        ''' before its context menu opens, so that MenuItemClicked knows what to act on.
        ''' </summary>
        Private Sub SetupPaddocks_MouseRightButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseRightButtonDown
            If _mapping AndAlso _mappingstarted Then
                'Cancel mapping
                link = Nothing
                rack.Children.Clear()
                _mappingstarted = False
                e.Handled = True
                ReDim _NewPoly(0)
                SaveRequired = True
            ElseIf _propmapping AndAlso _propmappingstarted Then
                'Cancel mapping
                link = Nothing
                rack.Children.Clear()
                _propmappingstarted = False
                e.Handled = True
                ReDim _NewPoly(0)
                SaveRequired = True
            ElseIf _nav Then
                'nav mode so reset map zoom
                Slider1.Value = 0
                e.Handled = True
            ElseIf e.Source.GetType Is GetType(Polygon) Then
                ActivePoly = e.Source
                UpdatePolyZindex(ActivePoly)
            ElseIf e.Source.GetType Is GetType(POI_Pin) Then
                ActivePOI = e.Source
                ' Clearing ActivePoly lets MenuItemClicked reach its pin branch, since the polygon
                ' branch is tested first.
                ActivePoly = Nothing
            ElseIf _moving Then
                ' In move mode, a right-click on anything else is consumed.
                e.Handled = True
            End If
        End Sub

        Private Sub SelectTextLayerMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            'Stub to ensure 'mouse over' tooltip is displayed

        End Sub
        Private Sub SelectTextLayerMouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            'Stub to ensure 'mouse over' tooltip is hidden
        End Sub

        ''' <summary>
        ''' Hover on a pin glows it and removes the paddock highlights. Nothing happens while a
        ''' shape is being dragged.
        ''' </summary>
        Private Sub SelectPOI(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            If (_pointer Or _moving) And Not _movingstarted Then
                DeselectAllPolies()
                Dim P As POI_Pin = TryCast(sender, POI_Pin)
                If _pointer Or _moving Or _nav Then
                    ApplySelectedPOIStyle(P)
                End If
            End If
        End Sub
        Private Sub DeSelectPOI(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            If (_pointer Or _moving) And Not _movingstarted Then
                Dim P As POI_Pin = TryCast(sender, POI_Pin)
                If _pointer Or _moving Or _nav Then
                    ApplyNormalPOIStyle(P)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Hover highlighting is suppressed during drags, navigation, tracing, label moves and POI
        ''' adding, so shapes do not flicker under those actions. Entering a paddock clears every
        ''' pin glow first.
        ''' </summary>
        Private Sub SelectPoly(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)

            If Not _movingstarted And Not _nav And Not _mapping And Not _movingstartedLabel And Not AddingPOI Then
                'Disable normint selected polys if mouse over and new poly is selected
                DeselectAllPOIs()
                Dim P As Polygon = TryCast(sender, Polygon)
                If _pointer Or _moving Or _nav Then
                    ApplySelectedPolyStyle(P)
                End If
            End If
        End Sub
        Private Sub DeSelectPoly(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            If Not _movingstarted And Not _nav And Not _mapping And Not _movingstartedLabel And Not AddingPOI Then
                Dim P As Polygon = TryCast(sender, Polygon)
                If _pointer Or _moving Or _nav Then
                    ApplyNormalPolyStyle(P)
                End If
            End If
        End Sub

        Private Sub ApplySelectedPOIStyle(ByVal p As POI_Pin)
            p.Style = Me.FindResource("POIShadowGlow")
        End Sub
        Private Sub ApplyNormalPOIStyle(ByVal p As POI_Pin)
            p.Style = Me.FindResource("POIShadow")
        End Sub

        Private Sub ApplySelectedPolyStyle(ByVal p As Polygon)
            If Not IsNothing(p) Then
                ' The highlight stroke is a fixed 4, not scaled by zoom. Bold text is applied only
                ' when the paddock has a name, because only named paddocks get a label.
                p.StrokeThickness = 4
                p.Opacity = 0.5
                Dim P_paddock As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(P_paddock) AndAlso P_paddock.PaddockName.Length > 0 Then
                    WPFShapeTextDecoration.TextShapeDecoration.SetTextBold(p, True)
                End If
            End If
        End Sub
        Private Sub ApplyNormalPolyStyle(ByVal p As Polygon)
            If Not IsNothing(p) Then
                ' M11 is the horizontal scale of the canvas zoom, so at zoom 2 the stroke becomes
                ' 1.5 and still looks about 3 pixels wide on screen.
                p.StrokeThickness = 3 / MasterCanvas.LayoutTransform.Value.M11
                p.Opacity = 0.3
                Dim P_paddock As Paddock = TryCast(p.Tag, Paddock)
                If Not IsNothing(P_paddock) AndAlso P_paddock.PaddockName.Length > 0 Then
                    WPFShapeTextDecoration.TextShapeDecoration.SetTextBold(p, False)
                End If
            End If
        End Sub

        Private Sub DeselectAllPolies()
            ' Uses the same guards as SelectPoly, so highlights are not cleared in the middle of
            ' an action.
            If Not _movingstarted And Not _nav And Not _mapping And Not _movingstartedLabel And Not AddingPOI Then
                For Each child In MasterCanvas.Children
                    Dim p As Polygon = TryCast(child, Polygon)
                    If Not IsNothing(p) Then
                        Dim pad As Paddock = TryCast(p.Tag, Paddock)
                        If Not IsNothing(pad) Then
                            ApplyNormalPolyStyle(p)
                        End If
                    End If
                Next
            End If
        End Sub
        Private Sub DeselectAllPOIs()
            If (_pointer Or _moving) And Not _movingstarted Then
                For Each child In MasterCanvas.Children
                    Dim p As POI_Pin = TryCast(child, POI_Pin)
                    If Not IsNothing(p) Then
                        ApplyNormalPOIStyle(p)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Assigns a location row dropped from the site list to the paddock under the mouse. Every
        ''' paddock, this one included, that already has the same name and GUID is asked about in
        ''' turn. The label anchor is placed at the drop point, and the labels are rebuilt at once.
        ''' </summary>
        Private Sub PaddockDropped(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)

            If e.Data.GetDataPresent(GetType(strPaddockRef)) Then
                Dim p As Polygon = TryCast(sender, Polygon)
                If IsNothing(p) Then
                    Exit Sub
                End If
                Dim P_paddock As Paddock = p.Tag
                If IsNothing(P_paddock) Then
                    Exit Sub
                End If

                Try
                    ' A Yes answer clears the other paddock's reference straight away, so a later
                    ' No still leaves the earlier ones cleared while this paddock is not changed.
                    Dim FinalDisplay As Boolean = True 'set to false when the user declines to re-assign a reference already used by another paddock
                    Dim PaddockRef As strPaddockRef = e.Data.GetData(GetType(strPaddockRef))

                    'Check if paddock name is already used on map and display warning if found
                    For Each pp In MasterCanvas.Children
                        Dim mp As Polygon = TryCast(pp, Polygon)
                        If Not IsNothing(mp) Then
                            Dim mPad As Paddock = TryCast(mp.Tag, Paddock)
                            If Not IsNothing(mPad) Then
                                ' The same location already on another paddock. Answering Yes
                                ' clears that paddock's reference; any other answer leaves this
                                ' paddock as it was.
                                If mPad.PaddockGUID = PaddockRef.PaddockGUID And mPad.PaddockName = PaddockRef.PaddockName Then
                                    Dim Result As MsgBoxResult = MsgBox("The Location '" & PaddockRef.PaddockName & "' is already assigned to another paddock. Do you want to remove the existing " & _
                                    "reference and reassign this paddock to '" & PaddockRef.PaddockName & "'?", MsgBoxStyle.YesNoCancel, "Re-assign Paddock Reference?")
                                    If Result <> MsgBoxResult.Yes Then
                                        FinalDisplay = False
                                    Else
                                        ' Nothing assigned to a Guid field is Guid.Empty.
                                        mPad.PaddockGUID = Nothing
                                        mPad.PaddockName = ""
                                    End If
                                End If
                            End If
                        End If
                    Next
                    If Not FinalDisplay Then
                        ApplyNormalPolyStyle(p)
                        Exit Sub
                    End If

                    P_paddock.PaddockName = PaddockRef.PaddockName
                    P_paddock.PaddockGUID = PaddockRef.PaddockGUID
                    ' The drop point is taken in the polygon's own coordinates, which is the space
                    ' the label anchor uses. A non-zero anchor stops AddPolyLabels from estimating
                    ' a centre.
                    Dim LabelAnchor As Point = e.GetPosition(p) 'try to set anchor to drop point
                    P_paddock.LabelAnchorX = LabelAnchor.X
                    P_paddock.LabelAnchorY = LabelAnchor.Y
                    LabelsRequired = True
                    ApplyNormalPolyStyle(p)
                    ' Called directly so the new label appears without waiting for a layout pass.
                    MasterCanvas_LayoutUpdated(Nothing, Nothing)
                Catch exp As Exception
                    MsgBox(exp.Message)
                End Try

                SaveRequired = True
            End If
        End Sub

        Private Sub PolyDragEnter(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
            Dim p As Polygon = TryCast(sender, Polygon)
            ApplySelectedPolyStyle(p)
        End Sub

        Private Sub PolyDragLeave(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs)
            Dim p As Polygon = TryCast(sender, Polygon)
            ' The status label goes back to "Ready" when a drag leaves a paddock.
            Me.lblCoords.Content = "Ready"
            ApplyNormalPolyStyle(p)
        End Sub

        ''' <summary>
        ''' A palette pin dropped on the canvas becomes a new POI at the drop point. Location rows
        ''' carry a strPaddockRef, not a ListBoxItem, so dropping one here on empty canvas does
        ''' nothing.
        ''' </summary>
        Private Sub MasterCanvas_Dropped(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles MasterCanvas.Drop
            If e.Data.GetDataPresent(GetType(ListBoxItem)) Then
                Try
                    Dim lbi As ListBoxItem = e.Data.GetData(GetType(ListBoxItem))
                    Dim selPOI As POI_Pin = lbi.Content
                    Dim p As Point = e.GetPosition(MasterCanvas)

                    'Add POI to Map DB
                    Dim newPOI As New POI
                    newPOI.POI_X = p.X
                    newPOI.POI_Y = p.Y - 25
                    ' Fill.ToString of a solid brush is its colour text, which ColorConverter
                    ' turns back into the fill in LoadPOIs.
                    newPOI.POI_Image = selPOI.Fill.ToString
                    newPOI.POI_Name = ""
                    newPOI.POI_Desc = "New POI"

                    'Add POI pin to the map
                    Dim pin As New POI_Pin
                    pin.Tag = newPOI
                    pin.Fill = selPOI.Fill
                    pin.ToolTip = "New POI"
                    pin.ContextMenu = poiContextMenu
                    pin.Style = Me.FindResource("POIShadow")
                    Canvas.SetTop(pin, p.Y - 25)
                    Canvas.SetLeft(pin, p.X)
                    MasterCanvas.Children.Add(pin)

                    'Set canvas to normal and close popup
                    MasterCanvas_LayoutUpdated(Nothing, Nothing)
                    ' The palette is closed after a drop, but AddingPOI stays set until another
                    ' mode button is used.
                    TogglePopup()
                    SetPOIsToFront()

                Catch exp As Exception
                    MsgBox(exp.Message)
                End Try

                SaveRequired = True

            End If
        End Sub

        ''' <summary>
        ''' Numbers pins one after another from zIndex + 1 in canvas order: with zIndex 7, three
        ''' pins get 8, 9 and 10. zIndex itself is not advanced, so callers that raise a paddock
        ''' call this afterwards to push the pins back above it.
        ''' </summary>
        Private Sub SetPOIsToFront()
            'reorder POIs so that they are above all other elements
            Dim c As Integer = zIndex + 1
            For Each item In MasterCanvas.Children
                If item.GetType Is GetType(POI_Pin) Then
                    Panel.SetZIndex(item, c)
                    c += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Only shapes below the current top are raised, so repeated clicks on the topmost paddock
        ''' do not keep raising zIndex. With zIndex 5 and a paddock at 3, zIndex becomes 6 and so
        ''' does the paddock; a second click changes nothing.
        ''' </summary>
        Private Sub UpdatePolyZindex(ByRef poly As Polygon)
            If Panel.GetZIndex(poly) < zIndex Then
                zIndex += 1
                Panel.SetZIndex(poly, zIndex)
            End If
            'reorder POIs so that they are above all other elements
            SetPOIsToFront()
        End Sub
        ''' <summary>
        ''' The same raise for the tracing path, without renumbering the pins.
        ''' </summary>
        Private Sub UpdatePShapeZindex(ByRef shap As Shape)
            If Panel.GetZIndex(shap) < zIndex Then
                zIndex += 1
                Panel.SetZIndex(shap, zIndex)
            End If
        End Sub


        Private Sub PolyMenuOpening(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            If sender.GetType Is GetType(Polygon) Then
                ActivePoly = TryCast(sender, Polygon)
            End If
        End Sub

        ''' <summary>
        ''' Polygon actions are tried first and pin actions only when no polygon is active.
        ''' Declining a removal returns without marking the map as changed. ActivePoly is cleared
        ''' after each polygon action, so the next menu use needs a new right-click. Any exception
        ''' is swallowed.
        ''' </summary>
        Private Sub MenuItemClicked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Try

                If Not IsNothing(ActivePoly) Then
                    Dim header As String = TryCast(sender, MenuItem).Header.ToString
                    ' Actions are chosen by the menu header text, so these strings must match the
                    ' headers set in SetupPaddocks_Loaded exactly.
                    Select Case header
                        Case Is = "Bring to Front"
                            UpdatePolyZindex(ActivePoly)
                        Case Is = "Send to Back"
                            Panel.SetZIndex(ActivePoly, 0)
                        Case Is = "Remove Paddock Reference"
                            'check if use really wants to remove prop reference
                            Dim Result As MsgBoxResult = MsgBox("Are you sure you want to remove the selected paddock's location reference?", MsgBoxStyle.YesNoCancel, "Confirm Remove")
                            If Result = MsgBoxResult.Yes Then
                                'remove the location reference from the paddock
                                Dim p As Paddock = ActivePoly.Tag
                                ' With an empty name, AddPolyLabels drops this paddock's label on
                                ' the rebuild that follows.
                                p.PaddockGUID = Nothing
                                p.PaddockName = ""
                                LabelsRequired = True
                                MasterCanvas_LayoutUpdated(Nothing, Nothing)
                            Else
                                Exit Sub
                            End If
                        Case Is = "Remove Paddock"
                            'check if use really wants to remove paddock
                            Dim Result As MsgBoxResult = MsgBox("Are you sure you want to completly remove the selected paddock and its location reference?", MsgBoxStyle.YesNoCancel, "Confirm Remove")
                            If Result = MsgBoxResult.Yes Then
                                'remove entire paddock from map
                                MasterCanvas.Children.Remove(ActivePoly)
                                ' Labels are rebuilt so that the remaining paddocks are labelled
                                ' again.
                                MasterCanvas_LayoutUpdated(Nothing, Nothing)
                                ActivePoly = Nothing
                            Else
                                Exit Sub
                            End If
                        ' Each colour sets both the visible fill and the ColourGroup text that
                        ' SaveProperty stores.
                        Case Is = "White"
                            Dim p As Paddock = ActivePoly.Tag
                            ActivePoly.Fill = New SolidColorBrush(Brushes.White.Color)
                            p.ColourGroup = Brushes.White.Color.ToString
                        Case Is = "Red"
                            Dim p As Paddock = ActivePoly.Tag
                            ActivePoly.Fill = New SolidColorBrush(Brushes.Red.Color)
                            p.ColourGroup = Brushes.Red.Color.ToString
                        Case Is = "Blue"
                            Dim p As Paddock = ActivePoly.Tag
                            ActivePoly.Fill = New SolidColorBrush(Brushes.Blue.Color)
                            p.ColourGroup = Brushes.Blue.Color.ToString
                        Case Is = "Green"
                            Dim p As Paddock = ActivePoly.Tag
                            ActivePoly.Fill = New SolidColorBrush(Brushes.Green.Color)
                            p.ColourGroup = Brushes.Green.Color.ToString
                        Case Is = "Yellow"
                            Dim p As Paddock = ActivePoly.Tag
                            ActivePoly.Fill = New SolidColorBrush(Brushes.Yellow.Color)
                            p.ColourGroup = Brushes.Yellow.Color.ToString
                        Case Is = "Remove Property Perimeter"
                            'check if use really wants to remove prop perimeter
                            Dim Result As MsgBoxResult = MsgBox("Are you sure you want to clear the existing property permiter?", MsgBoxStyle.YesNoCancel, "Confirm Property Permimeter Removal")
                            ' The map is marked as changed after this item even when the removal
                            ' is declined.
                            If Result = MsgBoxResult.Yes Then
                                ClearPermiterMap()
                            End If
                    End Select
                    ActivePoly = Nothing
                    SaveRequired = True
                    Exit Sub
                End If

                If Not IsNothing(ActivePOI) Then
                    Dim header As String = TryCast(sender, MenuItem).Header.ToString
                    Select Case header
                        ' ActivePOI is left set so that btnDescOK_Click writes the edited text
                        ' back to the same pin.
                        Case Is = "Edit Description"
                            Dim P As POI_Pin = ActivePOI
                            Dim PO As POI = TryCast(P.Tag, POI)
                            tbPOIDesc.Text = PO.POI_Desc.ToString
                            Popup2.PlacementTarget = P
                            Popup2.Placement = PlacementMode.Bottom
                            Popup2.IsOpen = True
                            tbPOIDesc.SelectAll()
                            tbPOIDesc.Focus()
                        Case Is = "Remove POI"
                            Dim Result As MsgBoxResult = MsgBox("Are you sure you want to remove this POI?", MsgBoxStyle.YesNoCancel, "Confirm POI Removal")
                            If Result = MsgBoxResult.Yes Then
                                Dim P As POI_Pin = ActivePOI
                                If Not IsNothing(P) Then
                                    MasterCanvas.Children.Remove(P)
                                End If
                            End If
                    End Select
                    ' Set for both pin actions, including a declined removal, which also covers
                    ' the description edited later in Popup2.
                    SaveRequired = True
                End If

            Catch exp1 As Exception

            End Try
        End Sub

        Private Sub btnDescCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Try
                Popup2.IsOpen = False
            Catch exp As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Writes the edited description to the POI data, which is saved, and to the pin's tooltip.
        ''' </summary>
        Private Sub btnDescOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
            Try
                Popup2.IsOpen = False
                Dim P As POI_Pin = ActivePOI
                Dim PO As POI = TryCast(P.Tag, POI)
                PO.POI_Desc = tbPOIDesc.Text
                P.ToolTip = tbPOIDesc.Text
            Catch exp As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Zooms through LayoutTransform, so the ScrollViewer sees the larger size and can scroll
        ''' over it. Strokes are divided by the scale to keep their on-screen width: at zoom 2,
        ''' paddocks get 1.5 and other polygons 2.5. Zooming in past 1 switches to navigation mode.
        ''' </summary>
        Private Sub Slider1_ValueChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Double)) Handles Slider1.ValueChanged
            If Not formloading Then
                Dim Scalevalue As Double = Slider1.Value
                ' Scaling from (0,0) keeps the top-left origin of the stored coordinates fixed.
                MasterCanvas.LayoutTransform = New ScaleTransform(Scalevalue, Scalevalue, 0, 0)
                paddockpath.StrokeThickness = 3 / Scalevalue
                'adjst sizes of polys on map
                For Each obj In MasterCanvas.Children
                    If obj.GetType Is GetType(Polygon) Then
                        Dim P As Polygon = TryCast(obj, Polygon)
                        'check if its a paddock Poly
                        Dim P_paddock As Paddock = TryCast(P.Tag, Paddock)
                        If Not IsNothing(P_paddock) Then
                            P.StrokeThickness = 3 / Scalevalue
                        Else
                            P.StrokeThickness = 5 / Scalevalue
                        End If
                    End If
                Next
                'Set Mode
                If Slider1.Value > 1 Then
                    btnNav.IsChecked = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' One wheel notch (Delta 120) changes zoom by 0.1, e.g. from 1 to 1.1. Slider1 keeps the
        ''' value within its own range. Zooming also switches to navigation mode, and nothing
        ''' happens while dragging, tracing or adding a POI.
        ''' </summary>
        Private Sub MasterCanvas_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs) Handles MasterCanvas.MouseWheel
            If Not _movingstarted And Not _mapping And Not _movingstartedLabel And Not AddingPOI Then
                Dim x As Double = e.Delta / 120 * 0.1
                Slider1.Value += x
                e.Handled = True
                DeselectAllPolies()
                btnNav.IsChecked = True
            End If
        End Sub

        ''' <summary>
        ''' In navigation mode, a double-click on the bare canvas zooms in by 0.5 and scrolls to the
        ''' clicked point's position in the viewer.
        ''' </summary>
        Private Sub SetupPaddocks_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDoubleClick
            If _nav Then
                If e.Source.GetType Is GetType(Canvas) Then
                    Slider1.Value += 0.5
                    ScrollViewer1.ScrollToHorizontalOffset(e.GetPosition(ScrollViewer1).X)
                    ScrollViewer1.ScrollToVerticalOffset(e.GetPosition(ScrollViewer1).Y)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs after every layout pass. The flag limits rebuilding to when labels actually
        ''' changed, and AddPolyLabels clears it so the layout pass caused by its own adorners does
        ''' not rebuild them again.
        ''' </summary>
        Private Sub MasterCanvas_LayoutUpdated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MasterCanvas.LayoutUpdated
            'this is triggered whenever the layout needs updating and requires prop poly labels to be updated
            If LabelsRequired Then
                AddPolyLabels()
            End If
        End Sub

        ''' <summary>
        ''' Removes the label adorners of all paddock polygons, then adds one TextShapeDecoration
        ''' for each named paddock. A stored anchor is used when present. Otherwise a position is
        ''' estimated from the bounding box and stored on the Paddock, so it is saved and reused.
        ''' Unnamed paddocks get no label.
        ''' </summary>
        Private Sub AddPolyLabels()
            Dim layer As AdornerLayer = AdornerLayer.GetAdornerLayer(Me.MasterCanvas)
            If layer Is Nothing Then
                MessageBox.Show("No adorner layer was found.")
                Return
            End If

            Dim adorners As New List(Of Adorner)
            For Each obj In MasterCanvas.Children
                'check if its a polg, if so check if has been assigned a paddock
                Dim poly As Polygon = TryCast(obj, Polygon)
                If Not IsNothing(poly) Then
                    Dim P_paddock As Paddock = TryCast(poly.Tag, Paddock)
                    If Not IsNothing(P_paddock) Then
                        If Not IsNothing(layer.GetAdorners(poly)) Then
                            For Each adorn In layer.GetAdorners(poly)
                                adorners.Add(adorn)
                            Next
                        End If
                    End If
                End If
            Next
            For Each oldAdorner In adorners
                layer.Remove(oldAdorner)
            Next


            Dim P_count As Integer = 0
            Dim textdecoration As WPFShapeTextDecoration.TextShapeDecoration
            Try
                For Each l In MasterCanvas.Children
                    If l.GetType Is GetType(Polygon) Then
                        Dim poly As Polygon = CType(l, Polygon)
                        Dim P_paddock As Paddock = TryCast(poly.Tag, Paddock)
                        If P_paddock IsNot Nothing Then
                            If P_paddock.PaddockName.Length > 0 Then
                                WPFShapeTextDecoration.TextShapeDecoration.SetText(poly, P_paddock.PaddockName)
                                'if label not set, estimate center of polygon and set as the label area

                                If IsNothing(P_paddock.LabelAnchorX) Or IsNothing(P_paddock.LabelAnchorY) Or (P_paddock.LabelAnchorX = 0 And P_paddock.LabelAnchorY = 0) Then


                                    ' Bounds come from the polygon's own points, ignoring any move
                                    ' offset, because the label anchor lives in the same
                                    ' coordinate space.
                                    Dim l_bound As Integer = PGetLeft(poly)
                                    Dim t_bound As Integer = PGetTop(poly)
                                    Dim r_bound As Integer = PGetRight(poly)
                                    Dim b_bound As Integer = PGetBottom(poly)
                                    Dim textFormatH As Integer = 20
                                    Dim textFormatL As Integer = 6 * (P_paddock.PaddockName.Length)
                                    ' The start point is the bounding-box centre pulled back by a
                                    ' rough text size. For bounds 100..300 by 50..150 and the name
                                    ' "North", the offsets are 100-30 = 70 and 50-20 = 30, giving
                                    ' (170,80). If that point is inside the fill, it is stored as
                                    ' (185,95).
                                    Dim t_Sx As Integer = (r_bound - l_bound) / 2 - textFormatL
                                    Dim t_Sy As Integer = (b_bound - t_bound) / 2 - textFormatH
                                    Dim anchor As New Point(l_bound + t_Sx, t_bound + t_Sy)


                                    'Set anchor to center of polygon using that point (+ auto indent for text
                                    'Poly must be convex in order to garantte the correct identification of the center
                                    'move the text anchor right in 1 pixel increments until it is "on the poly"
                                    Dim n_x As Integer = anchor.X

                                    Dim GaveUp As Boolean = False
                                    ' When the guess lies outside the shape, it is moved right one
                                    ' unit at a time until the fill contains it. Past X 2000 the
                                    ' search stops and the original guess is kept.
                                    While Not GaveUp AndAlso Not TLPointIsInPoly(anchor, poly)
                                        'Move text right 1 pixel until its within polygon
                                        anchor.X = anchor.X + 1
                                        If anchor.X > 2000 Then
                                            GaveUp = True
                                        End If
                                    End While
                                    If GaveUp Then
                                        anchor.X = n_x
                                    End If

                                    Dim newAnchor As Point = anchor
                                    newAnchor.X += 15
                                    newAnchor.Y += 15
                                    P_paddock.LabelAnchorX = newAnchor.X
                                    P_paddock.LabelAnchorY = newAnchor.Y
                                    WPFShapeTextDecoration.TextShapeDecoration.SetAnchor(poly, newAnchor)
                                Else
                                    'Set anchor to paddock label anchor
                                    WPFShapeTextDecoration.TextShapeDecoration.SetAnchor(poly, New Point(P_paddock.LabelAnchorX, P_paddock.LabelAnchorY))

                                End If

                                textdecoration = New WPFShapeTextDecoration.TextShapeDecoration(poly)
                                ' Labels can be clicked only if they were built in label moving
                                ' mode, so they do not block paddock clicks in other modes.
                                textdecoration.IsHitTestVisible = _MovingLabels 'adds abilty to click on label
                                textdecoration.ClipToBounds = True
                                layer.Add(textdecoration)
                                ' A press on a label starts a label drag through SelectTextLayer,
                                ' which acts only in label moving mode.
                                AddHandler textdecoration.PreviewMouseDown, AddressOf SelectTextLayer
                                'if tooltip is set on the graphics object, that tooltip also triggers when mousing over
                                'the tooltip which causes an infinite loop of tooltips activating, deactivating, activating etc.
                                AddHandler textdecoration.MouseEnter, AddressOf SelectTextLayerMouseEnter
                                AddHandler textdecoration.MouseLeave, AddressOf SelectTextLayerMouseLeave
                                P_count += 1
                            Else
                                'remove paddock labels if name removed
                                LabelsRequired = False
                            End If
                        End If
                    End If
                Next
                ' If an exception stops the loop before this line, the flag may stay set and the
                ' rebuild is tried again on the next layout pass.
                LabelsRequired = False
            Catch exp As Exception
            End Try

        End Sub

        Private Function GetPointInPoly(ByVal p As Point, ByVal poly As Polygon) As Point
            Dim OriginalP As Point = p
            While Not TLPointIsInPoly(OriginalP, poly)
                OriginalP.X = OriginalP.X + 1
            End While
            While BLPointIsInPoly(OriginalP, poly)
                OriginalP.Y = OriginalP.Y + 1
            End While
            Return OriginalP
        End Function

        ''' <summary>
        ''' RenderedGeometry is in the polygon's own coordinates, so the point is tested in the same
        ''' space as its Points and the label anchor.
        ''' </summary>
        Private Function TLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
            Dim geom As Geometry = poly.RenderedGeometry
            Dim PointInPoly As Boolean = geom.FillContains(p)
            Return PointInPoly
        End Function

        Private Function BLPointIsInPoly(ByVal p As Point, ByVal poly As Polygon) As Boolean
            Dim geom As Geometry = poly.RenderedGeometry
            Dim PointInPoly As Boolean = geom.FillContains(p)
            Return PointInPoly
        End Function

        ''' <summary>
        ''' Each bound rounds the extreme coordinate to an integer. Left and top start from a large
        ''' sentinel, which is returned for a polygon with no points.
        ''' </summary>
        Private Function PGetLeft(ByVal poly As Polygon) As Integer
            Dim l As Integer = 1500000
            For Each pnt In poly.Points
                If pnt.X < l Then
                    l = pnt.X
                End If
            Next
            Return l
        End Function

        Private Function PGetTop(ByVal poly As Polygon) As Integer
            Dim t As Integer = 1500000
            For Each pnt In poly.Points
                If pnt.Y < t Then
                    t = pnt.Y
                End If
            Next
            Return t
        End Function

        Private Function PGetRight(ByVal poly As Polygon) As Integer
            ' Right and bottom start from 0, so a polygon lying wholly at negative coordinates
            ' reports 0.
            Dim r As Integer = 0
            For Each pnt In poly.Points
                If pnt.X > r Then
                    r = pnt.X
                End If
            Next
            Return r
        End Function

        Private Function PGetBottom(ByVal poly As Polygon) As Integer
            Dim b As Integer = 0
            For Each pnt In poly.Points
                If pnt.Y > b Then
                    b = pnt.Y
                End If
            Next
            Return b
        End Function

        Private Sub SetupPaddocks_DragOver(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.DragOver
            ' Mouse-move events are not raised while DoDragDrop runs, so the drag image is moved
            ' from DragOver. A drag from outside the window has no drag image.
            If IsNothing(Me.dragAdorner) Then Exit Sub
            If DragObjectIsImage Then
                Me.dragAdorner.UpdatePOIPosition(e.GetPosition(MasterGrid))
            Else
                Me.dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
            End If
        End Sub

        ''' <summary>
        ''' Drop bubbles, so this runs after any canvas or paddock drop handler and always ends the
        ''' drag state.
        ''' </summary>
        Private Sub SetupPaddocks_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles Me.Drop
            RemoveAdorner()
            DragStarted = False
            DragObjectIsImage = False
        End Sub

        Public Sub ListBoxDragNDropEvents(ByVal sender As Object, ByVal e As System.EventArgs)
            'not used!!
        End Sub


        ' The ListBox control works in item collections. In the MouseDownHander,
        '    the ListBox control translate the mouse down point to an item in the drop down list.
        Private Sub MouseDownHandler(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
            ' Determine the ListBox related to the MouseDown event.
            Dim lb As ListBox = TryCast(sender, ListBox)
            ' Starts dragging a location row. GetObjectDataFromPoint converts the row into a
            ' strPaddockRef, the only payload PaddockDropped accepts. The drag image uses no style
            ' and moves through UpdatePosition because DragObjectIsImage is False.
            dragSource = CType(sender, ListBox)
            ' Create a UIElement to pass to the adorner.
            Dim source As New UIElement()

            ' Get the Data object from the point on the list.  GetObjectDataFromPoint returns 
            '     both the UIElement which represents the object in the ListBox and the object
            '     itself.
            ' 
            Dim o As Object = GetObjectDataFromPoint(dragSource, e.GetPosition(dragSource), source)
            Dim LVI As Object = GetLVIObjectFromPoint(dragSource, e.GetPosition(dragSource), source)

            If o IsNot Nothing Then
                ' Remove the current adorner.
                RemoveAdorner()
                'Create the Adorner on a UIElement(MasterGrid) so that we can drag the Adorner across the whole window.
                'May have to modify element if the window content changes.
                Me.dragAdorner = New AdornerDragDrop(MasterGrid, source, o, Nothing)

                'Adds the adorner to the adorner layer for the grid we need to drag.
                AdornerLayer.GetAdornerLayer(MasterGrid).Add(Me.dragAdorner)

                'Updates the location of the adorner.
                Me.dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
                DragStarted = True
                DragObjectIsImage = False
                lb.SelectedItem = LVI
                ' Blocks until the drag ends. The window's Drop handler then removes the drag
                ' image.
                DragDrop.DoDragDrop(dragSource, o, DragDropEffects.Link)
            End If
        End Sub

        ' Ends the drag started from the POI list when the mouse is released.
        Private Sub SourceDrop(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
            'Reset Drag Started on drop
            RemoveAdorner()
            DragStarted = False
        End Sub

        ' The below two functions control the adorner for you during the drag and drop operation.
        Private Sub DragOverHandler(ByVal sender As Object, ByVal e As DragEventArgs)
            Me.dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
        End Sub

        Private Sub DragOffHandler(ByVal sender As Object, ByVal e As DragEventArgs)
            Me.dragAdorner.UpdatePosition(e.GetPosition(MasterGrid))
        End Sub

        ' The DropHandler controls what happens when you drop the object you are dragging.
        Private Sub DropHandler(ByVal sender As Object, ByVal e As DragEventArgs)
            Dim target As ListBox = CType(sender, ListBox)

            ' The type of information you are moving from one collection to the other 
            '    supports a string type
            '
            Dim o As Object = e.Data.GetData(GetType(System.String))

            ' Remove the item from the source collection
            ' 
            CType(dragSource.ItemsSource, System.Collections.IList).Remove(o)

            ' Then you add it to the ListBox collection.
            '
            target.Items.Add(o)

            RemoveAdorner()
        End Sub

        ' This function retrieves the ListBoxItem that host the dragged/dropped item
        '      from a given point in the ListBox(the sender).
        ' 
        Private Shared Function GetLVIObjectFromPoint(ByVal source As ListBox, ByVal point As Point, ByRef dataContainer As UIElement) As Object
            dataContainer = Nothing
            ' To get the element at a point, you need to do a hit test.  
            ' You get an UIElement back and not a data item.
            '
            Dim element As UIElement = TryCast(source.InputHitTest(point), UIElement)

            If element IsNot Nothing Then
                Dim data As Object = DependencyProperty.UnsetValue

                ' Get the data item from the UIElement by using the ItemContainerGenerator.ItemFromContainer method.
                ' The ListBoxItem is the data container of the item being dragged and dropped.
                ' 
                While data Is DependencyProperty.UnsetValue
                    ' UnsetValue means the element is not a container, so the loop moves on to its
                    ' visual parent.
                    data = source.ItemContainerGenerator.ItemFromContainer(element)

                    If data Is DependencyProperty.UnsetValue Then
                        element = TryCast(VisualTreeHelper.GetParent(element), UIElement)
                    End If

                    If element Is source Then
                        Return Nothing
                    End If
                End While

                If data IsNot DependencyProperty.UnsetValue Then
                    dataContainer = element
                    Return data
                End If
            End If

            Return Nothing
        End Function

        ' Like GetLVIObjectFromPoint, but returns what the drop targets read: the POI palette's
        '      ListBoxItem itself, or for a location row a strPaddockRef with its code and GUID.
        '
        Private Shared Function GetObjectDataFromPoint(ByVal source As ListBox, ByVal point As Point, ByRef dataContainer As UIElement) As Object
            ' A location row yields its LocationCode text and a GUID parsed from LocationGUID. A
            ' LocationGUID whose text is not a GUID makes the Guid constructor throw. Any other
            ' item, such as a palette entry, is returned as it is.
            Dim data As Object = GetLVIObjectFromPoint(source, point, dataContainer)
            Dim row As DataRowView = TryCast(data, DataRowView)
            If row IsNot Nothing Then
                Dim PaddockRef As New strPaddockRef
                PaddockRef.PaddockName = row("LocationCode").ToString
                PaddockRef.PaddockGUID = New Guid(row("LocationGUID").ToString)
                Return PaddockRef
            End If
            Return data
        End Function

        ''' <summary>
        ''' Takes the drag image off MasterGrid's adorner layer. The reference is kept until the
        ''' next drag replaces it.
        ''' </summary>
        Private Sub RemoveAdorner()
            If Me.dragAdorner IsNot Nothing Then
                AdornerLayer.GetAdornerLayer(MasterGrid).Remove(Me.dragAdorner)
            End If
        End Sub

        Private Sub MasterCanvas_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles MasterCanvas.MouseEnter

        End Sub

        ''' <summary>
        ''' Selecting a site highlights the first paddock whose location GUID matches column 0 of
        ''' the row and stops there. The highlight lasts until a hover or deselect resets it.
        ''' </summary>
        Private Sub ListBox1_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ListBox1.SelectionChanged
            'Get selected Site
            If Not IsNothing(ListBox1.SelectedItem) Then
                Dim Drv As DataRowView = ListBox1.SelectedItem
                If Not IsNothing(Drv(0)) Then

                    DeselectAllPolies()

                    'loop through polys and select matching paddock
                    For Each obj In MasterCanvas.Children
                        Dim p As Polygon = TryCast(obj, Polygon)
                        If Not IsNothing(p) Then
                            Dim pad As Paddock = TryCast(p.Tag, Paddock)
                            If Not IsNothing(pad) AndAlso pad.PaddockGUID = New Guid(Drv(0).ToString) Then
                                ApplySelectedPolyStyle(p)
                                Exit Sub
                            End If
                        End If

                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Parametric segment test. ua and ub are the positions of the crossing point along each
        ''' segment, and both must lie in 0..1. Example: (0,0)-(10,10) against (0,10)-(10,0) gives
        ''' ua = 100/200 = 0.5 and ub = -100/-200 = 0.5, so they intersect. Ends that only touch
        ''' also count.
        ''' </summary>
        Private Function SegmentsIntersect(ByVal Line1 As LineGeometry, ByVal Line2 As LineGeometry) As Boolean
            Dim x1 As Single = CType(Line1.StartPoint.X, Single)
            Dim y1 As Single = CType(Line1.StartPoint.Y, Single)
            Dim x2 As Single = CType(Line1.EndPoint.X, Single)
            Dim y2 As Single = CType(Line1.EndPoint.Y, Single)

            Dim x3 As Single = CType(Line2.StartPoint.X, Single)
            Dim y3 As Single = CType(Line2.StartPoint.Y, Single)
            Dim x4 As Single = CType(Line2.EndPoint.X, Single)
            Dim y4 As Single = CType(Line2.EndPoint.Y, Single)

            Dim ax As Single = x2 - x1
            Dim ay As Single = y2 - y1
            Dim bx As Single = x4 - x3
            Dim by As Single = y4 - y3
            ' Parallel segments give a zero denominator. Single arithmetic then produces infinity
            ' or NaN rather than an exception, every comparison below fails, and the pair counts
            ' as not crossing.
            Dim ua As Single = (ax * (y3 - y1) + ay * (x1 - x3)) / (bx * ay - by * ax)
            Dim ub As Single = (bx * (y1 - y3) + by * (x3 - x1)) / (by * ax - bx * ay)

            Return (ua >= 0.0 And ua <= 1.0 And ub >= 0.0 And ub <= 1.0)
        End Function

        ''' <summary>
        ''' Tests a candidate segment against committed segments only once at least two exist. The
        ''' last committed segment is skipped because it always shares its end with the candidate's
        ''' start, and that touch would count as a crossing. With three committed segments s0, s1
        ''' and s2 (array length 4), the candidate is checked against s0 and s1.
        ''' </summary>
        Private Function LineCollisionDetected(ByVal newlink As Object) As Boolean
            LineCollisionDetected = False
            If _NewPoly.Length > 2 Then
                Dim testLine As LineGeometry = CType(newlink, LineGeometry)
                If Not IsNothing(testLine) Then
                    Dim l As Integer = 0
                    For l = 0 To _NewPoly.Length - 3
                        If SegmentsIntersect(testLine, _NewPoly(l)) Then
                            LineCollisionDetected = True
                            Exit For
                        End If
                    Next
                End If
            End If
        End Function

        ''' <summary>
        ''' Shoelace formula over all points except the last, which the tracing code always makes a
        ''' repeat of an earlier vertex. The closing term joins the second-to-last point back to the
        ''' first. Triangle (0,0),(10,0),(0,10) stored with its last point repeated gives terms 0
        ''' and 100, plus 0 for closing, so the area is 50. The sign is dropped so winding direction
        ''' does not matter, and at least two points are needed.
        ''' </summary>
        Private Function GetPolyAreaInPixles(ByVal PC As PointCollection) As Double
            Dim a As Double = 0
            Dim i As Integer = 0
            For i = 0 To PC.Count - 3
                Dim p1 As Double = PC(i).X * PC(i + 1).Y
                Dim p2 As Double = PC(i).Y * PC(i + 1).X
                a = a + p1 - p2
            Next
            Dim p3 As Double = PC(PC.Count - 2).Y * PC(0).X
            Dim p4 As Double = PC(PC.Count - 2).X * PC(0).Y
            a = a + p4 - p3
            If a / 2 < 0 Then
                Return (a / 2) * -1
            Else
                Return a / 2
            End If
        End Function

        ''' <summary>
        ''' Scales the paddock's share of the perimeter's pixel area. With an entered property size,
        ''' a 5000-unit paddock in a 200000-unit perimeter on 400 acres gives "(Approx: 10 Acres)".
        ''' Without a size it gives "(Approx: 2.5% of Property)". With no perimeter the result is
        ''' empty. The unit word follows the radio button checked when the call is made.
        ''' </summary>
        Private Function GetPolyEstArea(ByVal PixelArea As Double) As String
            Dim estA As String = ""
            Dim AC_Ha As String = " Acres)"

            If rbHectares.IsChecked Then
                AC_Ha = " Hectares)"
            End If

            'Old Data Check, if Map pixel area not set
            If Not IsNothing(CurrentMap.MapPixelArea) AndAlso CurrentMap.MapPixelArea > 0 Then
                'If Current Map Estimated area zone (WhatEver conversin we are using) is set
                Dim PropAc As Double
                Dim PropPct As Double
                ' The property size entered in tbPropSize turns the share into an area; without it
                ' the share is shown as a percentage.
                If Not IsNothing(CurrentMap.MapEstArea) AndAlso CurrentMap.MapEstArea > 0 Then
                    'calculate estimited area
                    PropAc = (PixelArea / CurrentMap.MapPixelArea) * CurrentMap.MapEstArea
                    estA = "(Approx: " & Math.Round(PropAc, 2).ToString & AC_Ha
                Else
                    'Calculate the est area of the poly compared to the percetage of the totl property covered
                    PropPct = (PixelArea / CurrentMap.MapPixelArea) * 100
                    estA = "(Approx: " & Math.Round(PropPct, 2).ToString & "% of Property)"
                End If
            End If
            Return estA

        End Function

        ''' <summary>
        ''' Rebuilds every paddock tooltip from its description plus a fresh estimate, after the
        ''' property size or units change. The pixel area is recomputed only when none was stored.
        ''' </summary>
        Private Sub RecalculatePaddockSizes()
            For Each obj In MasterCanvas.Children
                Dim poly As Polygon = TryCast(obj, Polygon)
                If Not IsNothing(poly) Then
                    Dim P_paddock As Paddock = TryCast(poly.Tag, Paddock)
                    If Not IsNothing(P_paddock) Then
                        'Old paddock area value = 0, recalculate
                        If IsNothing(P_paddock.PolyPixelArea) Or P_paddock.PolyPixelArea = 0 Then
                            P_paddock.PolyPixelArea = GetPolyAreaInPixles(poly.Points)
                        End If
                        'update the areas on the tooltips
                        poly.ToolTip = Nothing
                        If Not IsNothing(P_paddock.PaddockDesc) AndAlso P_paddock.PaddockDesc.Length > 0 Then
                            poly.ToolTip = P_paddock.PaddockDesc
                        End If

                        poly.ToolTip += GetPolyEstArea(P_paddock.PolyPixelArea)
                    End If
                End If
            Next
        End Sub


        ''' <summary>
        ''' A key whose converted name is a single character passes only if it is a digit. Keys with
        ''' longer names, such as the editing and arrow keys, pass unchanged. Every key press marks
        ''' the map as changed.
        ''' </summary>
        Private Sub tbPropSize_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles tbPropSize.KeyDown
            'Allow only number key inputs and backdelete
            Try
                Dim mKC As KeyConverter = New KeyConverter()
                Dim ks As String = mKC.ConvertToString(e.Key)
                If ks IsNot Nothing Then
                    If (ks.Length = 1) Then
                        e.Handled = Not Char.IsDigit(ks(0))
                    End If
                End If
            Catch exp As Exception
            End Try
            SaveRequired = True
        End Sub

        ''' <summary>
        ''' The text becomes the property's estimated area. An empty, zero or negative entry gives
        ''' 0. Text CDbl cannot read sets 0 and clears the box, which raises this handler again with
        ''' empty text. Tooltips are then refreshed with the new figure.
        ''' </summary>
        Private Sub tbPropSize_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles tbPropSize.TextChanged
            Try
                If tbPropSize.Text.Length > 0 Then
                    Dim x As Double = CDbl(tbPropSize.Text)
                    If x > 0 Then
                        CurrentMap.MapEstArea = x
                    Else
                        CurrentMap.MapEstArea = 0
                    End If
                Else
                    CurrentMap.MapEstArea = 0
                End If
            Catch exp As Exception
                CurrentMap.MapEstArea = 0
                tbPropSize.Clear()
            End Try
            RecalculatePaddockSizes()
            SaveRequired = True
        End Sub

        ''' <summary>
        ''' Offers to convert the entered hectares to acres, e.g. 100 becomes 247. Writing the text
        ''' raises tbPropSize_TextChanged, which stores it and refreshes the tooltips. Tooltips are
        ''' recalculated here anyway, so the unit word changes even when the conversion is declined.
        ''' </summary>
        Private Sub rbAcres_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbAcres.Checked
            If Not formloading AndAlso tbPropSize.Text.Length > 0 Then
                Dim Result As MsgBoxResult = MsgBox("Do you wish to convert the currrent area(" & tbPropSize.Text & " hectares) to acres?", MsgBoxStyle.YesNo, "Convert Area?")
                If Result = MsgBoxResult.Yes Then
                    'Convert Hectares to Acres
                    Dim cA As Double = tbPropSize.Text
                    'conversion rate is 2.47 acres to 1 hectare
                    Dim acc As Double = (cA * 2.47)
                    acc = System.Math.Round(acc, 2)

                    tbPropSize.Text = acc.ToString()
                End If
            End If
            RecalculatePaddockSizes()
            SaveRequired = True
        End Sub

        ''' <summary>
        ''' The reverse conversion, rounded to two places: 247 acres becomes 100 hectares.
        ''' </summary>
        Private Sub rbHectares_Checked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles rbHectares.Checked
            If Not formloading AndAlso tbPropSize.Text.Length > 0 Then
                Dim Result As MsgBoxResult = MsgBox("Do you wish to convert the currrent area(" & tbPropSize.Text & " acres) to hectares?", MsgBoxStyle.YesNo, "Convert Area?")
                If Result = MsgBoxResult.Yes Then
                    'convert acres to hectares
                    Dim cA As Double = tbPropSize.Text
                    'conversion rate is 2.47 acres to 1 hectare
                    Dim acc As Double = (cA / 2.47)
                    acc = System.Math.Round(acc, 2)

                    tbPropSize.Text = acc.ToString()
                End If
            End If
            RecalculatePaddockSizes()
            SaveRequired = True
        End Sub

        ''' <summary>
        ''' Deletes the selected property's map from the database, reloads the property list, and
        ''' selects the same property again. That selection raises ComboBox1_SelectionChanged, which
        ''' shows the property without its map.
        ''' </summary>
        Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Button2.Click
            If Not IsNothing(CurrentMap.PropertyGUID) AndAlso Not IsNothing(ComboBox1.SelectedItem) AndAlso ComboBox1.SelectedItem.ToString.Length > 0 Then

                Dim Result As MsgBoxResult = MsgBox("This will remove all references to this properties map including all Mapped Paddocks, POI's and other map data for this property. Are you sure you want to remove this property map?", MsgBoxStyle.YesNoCancel, "Confirm Remove")
                If Result = MsgBoxResult.Yes Then
                    ' Kept before LoadProperties resets the picker, because re-selecting the
                    ' property needs the old value.
                    Dim TPguid As Guid = Me.ComboBox1.SelectedValue
                    ' Cleared before reloading, and again after it since ClearCanvas's emptied text
                    ' boxes set it, so the SelectionChanged save prompt is not offered for the map
                    ' just removed.
                    SaveRequired = False
                    dbcls.RemoveMap(CurrentMap)
                    LoadProperties()
                    SaveRequired = False
                    ComboBox1.SelectedValue = TPguid
                End If


            End If
        End Sub

        Private Sub tbPropImage_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles tbPropImage.TextChanged
            ' Raised by any change, including the one LoadProperty makes, which it clears again at
            ' its end.
            SaveRequired = True
        End Sub
    End Class

End Namespace
