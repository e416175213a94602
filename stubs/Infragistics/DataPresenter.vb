' Stand-in for Infragistics' WPF data grid (not served by any registry here): only the members
' that VisualFarm calls, handed to WPF's own DataGrid.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Infragistics.Windows.Controls

<Assembly: XmlnsDefinition("http://infragistics.com/DataPresenter", "Infragistics.Windows.DataPresenter")>

Namespace Infragistics.Windows.Controls
    Public Enum SelectionType
        [Single]
        Extended
    End Enum
End Namespace

Namespace Infragistics.Windows.DataPresenter

    Public Enum CellClickAction
        SelectCell
    End Enum

    ''' <summary>
    ''' A DataGrid that shows the rows of the DataView it is given, one column a field.
    ''' </summary>
    Public Class DataPresenterBase
        Inherits DataGrid

        Private ReadOnly _Records As New RecordCollection(Me)

        Public Sub New()
            AutoGenerateColumns = False
            CanUserAddRows = False
            CanUserDeleteRows = False
        End Sub

        ''' <summary>
        ''' Binding a DataView builds the field layout from its table's columns, even with no rows.
        ''' </summary>
        Public Property DataSource() As IEnumerable
            Get
                Return ItemsSource
            End Get
            Set(ByVal value As IEnumerable)
                ' Only a DataView gets columns. Any other source is still bound, but with
                ' AutoGenerateColumns off it shows no columns and leaves the field layout empty,
                ' whereas Infragistics' XamDataGrid generates fields for other bindable lists as
                ' well.
                Columns.Clear()
                _Records.FieldLayout = New FieldLayout(Me)
                Dim view As DataView = TryCast(value, DataView)
                If Not IsNothing(view) Then
                    For Each dc As DataColumn In view.Table.Columns
                        Dim column As New DataGridTextColumn
                        column.Header = dc.ColumnName
                        column.Binding = New Binding("[" & dc.ColumnName & "]")
                        Columns.Add(column)
                        _Records.FieldLayout.Add(dc.ColumnName, column)
                    Next
                End If
                ItemsSource = value
            End Set
        End Property

        Public ReadOnly Property Records() As RecordCollection
            Get
                Return _Records
            End Get
        End Property

        Public Shadows ReadOnly Property SelectedItems() As SelectedItemHolder
            Get
                Return New SelectedItemHolder(Me)
            End Get
        End Property

        Public ReadOnly Property RecordManager() As RecordManager
            Get
                Return New RecordManager(Me)
            End Get
        End Property

        ''' <summary>
        ''' A press on one of several selected rows keeps them all selected, so that they can be dragged.
        ''' </summary>
        Protected Overrides Sub OnPreviewMouseLeftButtonDown(ByVal e As MouseButtonEventArgs)
            Dim row As DataGridRow = TryCast(ItemsControl.ContainerFromElement(Me, TryCast(e.OriginalSource, DependencyObject)), DataGridRow)
            If Keyboard.Modifiers = ModifierKeys.None AndAlso SelectedRows.Count > 1 AndAlso row IsNot Nothing AndAlso row.IsSelected Then e.Handled = True
            MyBase.OnPreviewMouseLeftButtonDown(e)
        End Sub

        Friend ReadOnly Property SelectedRows() As IList
            Get
                Return MyBase.SelectedItems
            End Get
        End Property

        ''' <summary>
        ''' What the user has selected in one grid; it follows the grid's selection.
        ''' </summary>
        Public Class SelectedItemHolder
            Private ReadOnly _Grid As DataPresenterBase

            Friend Sub New(ByVal grid As DataPresenterBase)
                _Grid = grid
            End Sub

            Public ReadOnly Property Records() As SelectedRecordCollection
                Get
                    Return New SelectedRecordCollection(_Grid)
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return _Grid.SelectedRows.Count
                End Get
            End Property
        End Class
    End Class

    Public Class XamDataGrid
        Inherits DataPresenterBase
    End Class

    Public Class RecordCollection
        Private ReadOnly _Grid As DataPresenterBase

        Friend Sub New(ByVal grid As DataPresenterBase)
            _Grid = grid
        End Sub

        Public Property FieldLayout() As FieldLayout

        Public ReadOnly Property Count() As Integer
            Get
                Return _Grid.Items.Count
            End Get
        End Property
    End Class

    Public Class RecordManager
        Private ReadOnly _Grid As DataPresenterBase

        Friend Sub New(ByVal grid As DataPresenterBase)
            _Grid = grid
        End Sub

        ''' <summary>
        ''' Every row the grid shows, as records.
        ''' </summary>
        Public ReadOnly Property Current() As List(Of DataRecord)
            Get
                Dim list As New List(Of DataRecord)
                For Each item As Object In _Grid.Items
                    list.Add(New DataRecord(item))
                Next
                Return list
            End Get
        End Property
    End Class

    Public Class SelectedRecordCollection
        Implements IEnumerable(Of DataRecord)

        Private ReadOnly _Grid As DataPresenterBase

        Friend Sub New(ByVal grid As DataPresenterBase)
            _Grid = grid
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _Grid.SelectedRows.Count
            End Get
        End Property

        Public Sub Clear()
            _Grid.UnselectAll()
        End Sub

        Public Sub AddRange(ByVal records() As DataRecord)
            For Each r As DataRecord In records
                If Not _Grid.SelectedRows.Contains(r.DataItem) Then _Grid.SelectedRows.Add(r.DataItem)
            Next
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DataRecord) Implements IEnumerable(Of DataRecord).GetEnumerator
            Dim list As New List(Of DataRecord)
            For Each item As Object In _Grid.SelectedRows
                list.Add(New DataRecord(item))
            Next
            Return list.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' One row of the grid; its cells are read by field name.
    ''' </summary>
    Public Class DataRecord
        Public ReadOnly Property DataItem() As Object

        Friend Sub New(ByVal item As Object)
            DataItem = item
        End Sub

        Public ReadOnly Property Cells() As CellCollection
            Get
                ' Cells can be read only when the row is a DataRowView, and any other data item
                ' makes this cast throw, whereas Infragistics reads the cells of records bound to
                ' other kinds of item too.
                Return New CellCollection(CType(DataItem, DataRowView))
            End Get
        End Property
    End Class

    Public Class CellCollection
        Private ReadOnly _Row As DataRowView

        Friend Sub New(ByVal row As DataRowView)
            _Row = row
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Cell
            Get
                Return New Cell(_Row(name))
            End Get
        End Property
    End Class

    Public Class Cell
        Public ReadOnly Property Value() As Object

        Friend Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' The fields of a bound table, with the settings that apply to all of them.
    ''' </summary>
    Public Class FieldLayout
        Private ReadOnly _Fields As New Dictionary(Of String, Field)
        Private ReadOnly _Columns As New List(Of DataGridColumn)
        Private ReadOnly _Grid As DataPresenterBase

        Friend Sub New(ByVal grid As DataPresenterBase)
            _Grid = grid
        End Sub

        Friend Sub Add(ByVal name As String, ByVal column As DataGridColumn)
            _Fields(name) = New Field(column)
            _Columns.Add(column)
        End Sub

        Public ReadOnly Property Fields(ByVal name As String) As Field
            Get
                Return _Fields(name)
            End Get
        End Property

        Public ReadOnly Property Settings() As FieldLayoutSettings
            Get
                Return New FieldLayoutSettings(_Grid)
            End Get
        End Property

        Public ReadOnly Property FieldSettings() As FieldSettings
            Get
                Return New FieldSettings(_Columns, _Grid)
            End Get
        End Property
    End Class

    Public Class Field
        Private ReadOnly _Column As DataGridColumn

        Friend Sub New(ByVal column As DataGridColumn)
            _Column = column
        End Sub

        Public Property Visibility() As Visibility
            Get
                Return _Column.Visibility
            End Get
            Set(ByVal value As Visibility)
                _Column.Visibility = value
            End Set
        End Property

        Public ReadOnly Property Settings() As FieldSettings
            Get
                Return New FieldSettings(New List(Of DataGridColumn) From {_Column}, Nothing)
            End Get
        End Property
    End Class

    Public Class FieldLayoutSettings
        Private ReadOnly _Grid As DataPresenterBase

        Friend Sub New(ByVal grid As DataPresenterBase)
            _Grid = grid
        End Sub

        Public WriteOnly Property SelectionTypeRecord() As SelectionType
            Set(ByVal value As SelectionType)
                If value = SelectionType.Extended Then
                    _Grid.SelectionMode = DataGridSelectionMode.Extended
                Else
                    _Grid.SelectionMode = DataGridSelectionMode.Single
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Settings applied to the given columns as they are set.
    ''' </summary>
    Public Class FieldSettings
        Private ReadOnly _Columns As List(Of DataGridColumn)
        Private ReadOnly _Grid As DataPresenterBase

        Friend Sub New(ByVal columns As List(Of DataGridColumn), ByVal grid As DataPresenterBase)
            _Columns = columns
            _Grid = grid
        End Sub

        Public WriteOnly Property AllowEdit() As Boolean
            Set(ByVal value As Boolean)
                For Each column As DataGridColumn In _Columns
                    column.IsReadOnly = Not value
                Next
            End Set
        End Property

        ''' <summary>
        ''' A click on a cell selects its whole record.
        ''' </summary>
        Public WriteOnly Property CellClickAction() As CellClickAction
            Set(ByVal value As CellClickAction)
                ' The value is ignored and every setting selects full rows, unlike Infragistics,
                ' where CellClickAction.SelectCell selects only the clicked cell.
                _Grid.SelectionUnit = DataGridSelectionUnit.FullRow
            End Set
        End Property

        Public WriteOnly Property CellWidth() As Double
            Set(ByVal value As Double)
                For Each column As DataGridColumn In _Columns
                    column.Width = New DataGridLength(value)
                Next
            End Set
        End Property
    End Class

End Namespace
