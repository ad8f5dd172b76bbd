' Stand-in for DevExpress WinForms (XtraGrid, Data): GridControl hosts a DataGridView in virtual mode; its GridView
' keeps the columns and the rows of the bound list, reads cells from the row objects' properties and writes edits back.
Namespace DevExpress.Data
    Public Enum ColumnSortOrder
        None
        Ascending
        Descending
    End Enum
End Namespace

Namespace DevExpress.XtraGrid.Views.Base
    Public Enum ShowButtonModeEnum
        [Default]
        ShowAlways
    End Enum

    Public Class BaseView
        Inherits Component
        Public Property Name As String
    End Class
End Namespace

Namespace DevExpress.XtraGrid
    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        Friend ReadOnly Grid As New DataGridView With {.Dock = DockStyle.Fill, .VirtualMode = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .BackgroundColor = SystemColors.Window}
        Private _dataSource As Object
        Private _mainView As DevExpress.XtraGrid.Views.Base.BaseView

        Public Sub New()
            Controls.Add(Grid)
            AddHandler Grid.Click, Sub(s, e) OnClick(e)
        End Sub

        Public ReadOnly Property RepositoryItems As New List(Of DevExpress.XtraEditors.Repository.RepositoryItem)
        Public ReadOnly Property ViewCollection As New List(Of DevExpress.XtraGrid.Views.Base.BaseView)
        Public Property MenuManager As Object

        ''' <summary>
        ''' Setting MainView only attaches the view and loads no rows. In this stub, rows appear
        ''' only if DataSource is set after MainView or RefreshDataSource is called, whereas
        ''' DevExpress shows the data in either order.
        ''' </summary>
        Public Property MainView As DevExpress.XtraGrid.Views.Base.BaseView
            Get
                Return _mainView
            End Get
            Set(v As DevExpress.XtraGrid.Views.Base.BaseView)
                _mainView = v
                If View IsNot Nothing Then View.GridControl = Me
            End Set
        End Property

        ''' <summary>The bound list of row objects; setting it reloads the view (and creates its columns if it has none).</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(v As Object)
                _dataSource = v
                View?.Load(True)
            End Set
        End Property

        Public Sub RefreshDataSource()
            View?.Load(False)
        End Sub

        Private ReadOnly Property View As DevExpress.XtraGrid.Views.Grid.GridView
            Get
                Return TryCast(_mainView, DevExpress.XtraGrid.Views.Grid.GridView)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Columns
    Public Class ColumnOptions
        Private ReadOnly column As GridColumn
        Private _allowEdit As Boolean = True

        Friend Sub New(column As GridColumn)
            Me.column = column
        End Sub

        ''' <summary>
        ''' AllowMove has no effect in this stub.
        ''' </summary>
        Public Property AllowMove As Boolean = True

        Public Property AllowEdit As Boolean
            Get
                Return _allowEdit
            End Get
            Set(v As Boolean)
                _allowEdit = v
                column.Apply()
            End Set
        End Property
    End Class

    ''' <summary>A column of a GridView, showing the property named FieldName of each row object (none for an unbound column).</summary>
    Public Class GridColumn
        Private Shared sortCounter As Integer
        Private _caption As String
        Private _width As Integer = 75
        Private _visible As Boolean = True
        Private _sortOrder As DevExpress.Data.ColumnSortOrder
        Private _columnEdit As DevExpress.XtraEditors.Repository.RepositoryItem
        Friend View As DevExpress.XtraGrid.Views.Grid.GridView
        Friend Col As DataGridViewColumn
        Friend Prop As PropertyDescriptor
        Friend SortIndex As Integer

        Public Sub New()
            OptionsColumn = New ColumnOptions(Me)
        End Sub

        Public Property FieldName As String
        Public Property ShowButtonMode As DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum
        Public ReadOnly Property OptionsColumn As ColumnOptions

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(v As String)
                _caption = v
                Apply()
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(v As Integer)
                _width = v
                Apply()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(v As Boolean)
                _visible = v
                Apply()
            End Set
        End Property

        Public Property SortOrder As DevExpress.Data.ColumnSortOrder
            Get
                Return _sortOrder
            End Get
            Set(v As DevExpress.Data.ColumnSortOrder)
                If _sortOrder = DevExpress.Data.ColumnSortOrder.None Then
                    sortCounter += 1
                    SortIndex = sortCounter
                End If
                _sortOrder = v
                View?.SortChanged()
            End Set
        End Property

        ''' <summary>A RepositoryItemButtonEdit makes the column a button column, a RepositoryItemCheckEdit a check-box column.</summary>
        Public Property ColumnEdit As DevExpress.XtraEditors.Repository.RepositoryItem
            Get
                Return _columnEdit
            End Get
            Set(v As DevExpress.XtraEditors.Repository.RepositoryItem)
                _columnEdit = v
                View?.Rebuild()
            End Set
        End Property

        Friend Sub ClearSortOrder()
            _sortOrder = DevExpress.Data.ColumnSortOrder.None
        End Sub

        Friend Function MakeColumn() As DataGridViewColumn
            Dim column As DataGridViewColumn
            If TypeOf _columnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit Then
                column = New DataGridViewButtonColumn With {.Text = "...", .UseColumnTextForButtonValue = True}
            ElseIf TypeOf _columnEdit Is DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit OrElse
                    (Prop IsNot Nothing AndAlso Prop.PropertyType Is GetType(Boolean)) Then
                column = New DataGridViewCheckBoxColumn
            Else
                column = New DataGridViewTextBoxColumn
            End If
            column.Name = FieldName
            If Prop IsNot Nothing Then column.ValueType = Prop.PropertyType
            Return column
        End Function

        Friend Sub Apply()
            If Col Is Nothing Then Return
            Col.HeaderText = _caption
            Col.Visible = _visible
            Col.ReadOnly = Not OptionsColumn.AllowEdit OrElse (Prop IsNot Nothing AndAlso Prop.IsReadOnly)
            View?.FitColumns()
        End Sub
    End Class

    Public Class GridColumnCollection
        Private ReadOnly view As DevExpress.XtraGrid.Views.Grid.GridView
        Friend ReadOnly List As New List(Of GridColumn)

        Friend Sub New(view As DevExpress.XtraGrid.Views.Grid.GridView)
            Me.view = view
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As GridColumn
            Get
                Return List(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(fieldName As String) As GridColumn
            Get
                Return List.FirstOrDefault(Function(c) c.FieldName = fieldName)
            End Get
        End Property

        Public Sub Clear()
            List.Clear()
            view.Rebuild()
        End Sub

        ''' <summary>Adds a visible column for the field (an unbound one if the row objects have no such property).</summary>
        Public Function AddVisible(fieldName As String, caption As String) As GridColumn
            Dim column = Add(fieldName, caption)
            view.Rebuild()
            Return column
        End Function

        Friend Function Add(fieldName As String, caption As String) As GridColumn
            Dim column As New GridColumn With {.FieldName = fieldName, .Caption = caption, .View = view}
            List.Add(column)
            Return column
        End Function
    End Class
End Namespace

Namespace DevExpress.XtraGrid.Views.Grid
    ''' <summary>
    ''' This carries no row or column here, whereas the DevExpress event args identify the clicked
    ''' row and column.
    ''' </summary>
    Public Class RowCellClickEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Only ColumnAutoWidth and ShowIndicator are used by this stub. The auto-filter row and the
    ''' group panel are never shown, though DevExpress shows the group panel by default.
    ''' </summary>
    Public Class GridOptionsView
        Public Property ColumnAutoWidth As Boolean = True
        Public Property ShowAutoFilterRow As Boolean
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowIndicator As Boolean = True
    End Class

    Public Class GridOptionsFind
        Public Property ClearFindOnClose As Boolean
    End Class

    Public Class GridOptionsSelection
        Public Property EnableAppearanceFocusedCell As Boolean = True
    End Class

    ''' <summary>The rows (objects of the control's DataSource, in sort order) and columns shown by a GridControl.</summary>
    Public Class GridView
        Inherits DevExpress.XtraGrid.Views.Base.BaseView
        Implements ISupportInitialize

        Private _gridControl As DevExpress.XtraGrid.GridControl
        Private props As PropertyDescriptorCollection
        Private rows As New List(Of Object)
        Private sortLock As Integer

        Public Sub New()
            Columns = New DevExpress.XtraGrid.Columns.GridColumnCollection(Me)
        End Sub

        Public Event RowCellClick(sender As Object, e As RowCellClickEventArgs)
        Public Event DoubleClick As EventHandler
        Public ReadOnly Property Columns As DevExpress.XtraGrid.Columns.GridColumnCollection
        ''' <summary>
        ''' OptionsFind, OptionsSelection and DetailHeight have no effect in this stub.
        ''' </summary>
        Public ReadOnly Property OptionsFind As New GridOptionsFind
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection
        Public ReadOnly Property OptionsView As New GridOptionsView
        Public Property DetailHeight As Integer

        Public Property GridControl As DevExpress.XtraGrid.GridControl
            Get
                Return _gridControl
            End Get
            Set(v As DevExpress.XtraGrid.GridControl)
                If v Is _gridControl Then Return
                _gridControl = v
                Dim g = v.Grid
                AddHandler g.CellValueNeeded, AddressOf CellValueNeeded
                AddHandler g.CellValuePushed, AddressOf CellValuePushed
                AddHandler g.CurrentCellDirtyStateChanged, AddressOf DirtyStateChanged
                AddHandler g.CellContentClick, AddressOf CellContentClick
                AddHandler g.CellClick, Sub(s, e) If e.RowIndex >= 0 Then RaiseEvent RowCellClick(Me, New RowCellClickEventArgs)
                AddHandler g.DoubleClick, Sub(s, e) RaiseEvent DoubleClick(Me, e)
                ' Invalid cell values are dropped silently here, with no error shown as DevExpress
                ' shows one.
                AddHandler g.DataError, Sub(s, e) e.ThrowException = False
                AddHandler g.SizeChanged, Sub(s, e) FitColumns()
            End Set
        End Property

        ''' <summary>Reads the rows from the control's DataSource; with populate, a view without columns gets one per property.</summary>
        Friend Sub Load(populate As Boolean)
            ' Only an IEnumerable source gives rows here. A DataTable, which DevExpress binds
            ' through IListSource, shows nothing in this stub.
            Dim source = TryCast(_gridControl?.DataSource, IEnumerable)
            props = Nothing
            If source IsNot Nothing Then
                Dim listType = source.GetType().GetInterfaces().FirstOrDefault(Function(i) i.IsGenericType AndAlso i.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )))
                Dim itemType = If(listType Is Nothing, source.Cast(Of Object)().FirstOrDefault()?.GetType(), listType.GetGenericArguments()(0))
                If itemType IsNot Nothing Then props = TypeDescriptor.GetProperties(itemType)
            End If
            If populate AndAlso Columns.List.Count = 0 AndAlso props IsNot Nothing Then
                For Each p As PropertyDescriptor In props
                    If p.IsBrowsable Then Columns.Add(p.Name, p.DisplayName)
                Next
            End If
            LoadRows()
            Rebuild()
        End Sub

        Private Sub LoadRows()
            Dim source = TryCast(_gridControl?.DataSource, IEnumerable)
            rows = If(source Is Nothing, New List(Of Object), source.Cast(Of Object)().ToList())
            Dim sorted As IOrderedEnumerable(Of Object) = Nothing
            For Each c In Columns.List.Where(Function(x) x.SortOrder <> DevExpress.Data.ColumnSortOrder.None AndAlso x.Prop IsNot Nothing).OrderBy(Function(x) x.SortIndex)
                Dim p = c.Prop
                Dim key As Func(Of Object, Object) = Function(o) p.GetValue(o)
                Dim descending = c.SortOrder = DevExpress.Data.ColumnSortOrder.Descending
                If sorted Is Nothing Then
                    sorted = If(descending, rows.OrderByDescending(key), rows.OrderBy(key))
                Else
                    sorted = If(descending, sorted.ThenByDescending(key), sorted.ThenBy(key))
                End If
            Next
            If sorted IsNot Nothing Then rows = sorted.ToList()
        End Sub

        ''' <summary>Makes the DataGridView's columns again from the GridColumns and shows the rows.</summary>
        Friend Sub Rebuild()
            If _gridControl Is Nothing Then Return
            Dim g = _gridControl.Grid
            g.Columns.Clear()
            g.RowHeadersVisible = OptionsView.ShowIndicator
            For Each c In Columns.List
                c.Prop = If(props Is Nothing, Nothing, props.Find(c.FieldName, True))
                c.Col = c.MakeColumn()
                g.Columns.Add(c.Col)
                c.Apply()
            Next
            g.RowCount = If(g.Columns.Count = 0, 0, rows.Count)
            g.Invalidate()
        End Sub

        ''' <summary>Sets the shown widths from the columns' Width; with ColumnAutoWidth they are scaled to fill the grid.</summary>
        Friend Sub FitColumns()
            If _gridControl Is Nothing Then Return
            Dim g = _gridControl.Grid
            Dim shown = Columns.List.Where(Function(c) c.Col IsNot Nothing AndAlso c.Visible).ToList()
            Dim total = shown.Sum(Function(c) Math.Max(c.Width, 1))
            Dim room = g.ClientSize.Width - If(g.RowHeadersVisible, g.RowHeadersWidth, 0) - SystemInformation.VerticalScrollBarWidth - 2
            For Each c In shown
                Dim w = If(OptionsView.ColumnAutoWidth AndAlso room > 0, Math.Max(c.Width, 1) * room \ total, c.Width)
                c.Col.Width = Math.Max(w, c.Col.MinimumWidth)
            Next
        End Sub

        Friend Sub SortChanged()
            If sortLock > 0 OrElse _gridControl Is Nothing Then Return
            LoadRows()
            _gridControl.Grid.Invalidate()
        End Sub

        Private Sub CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim p = Columns.List(e.ColumnIndex).Prop
            If p IsNot Nothing AndAlso e.RowIndex < rows.Count Then e.Value = p.GetValue(rows(e.RowIndex))
        End Sub

        Private Sub CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs)
            Dim p = Columns.List(e.ColumnIndex).Prop
            If p IsNot Nothing AndAlso e.RowIndex < rows.Count Then p.SetValue(rows(e.RowIndex), e.Value)
        End Sub

        Private Sub DirtyStateChanged(sender As Object, e As EventArgs)
            Dim g = _gridControl.Grid
            If g.IsCurrentCellDirty AndAlso TypeOf g.CurrentCell Is DataGridViewCheckBoxCell Then g.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        Private Sub CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 Then Return
            Dim edit = TryCast(Columns.List(e.ColumnIndex).ColumnEdit, DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit)
            If edit IsNot Nothing Then edit.RaiseButtonClick()
        End Sub

        ''' <summary>The named property of the focused row's object, or Nothing without a focused row.</summary>
        Public Function GetFocusedRowCellValue(fieldName As String) As Object
            ' This reads through the row object's property only, so an unbound column gives
            ' Nothing here, whereas DevExpress returns the column's unbound value.
            Dim cell = _gridControl?.Grid.CurrentCell
            If cell Is Nothing OrElse cell.RowIndex >= rows.Count OrElse props Is Nothing Then Return Nothing
            Return props.Find(fieldName, True)?.GetValue(rows(cell.RowIndex))
        End Function

        Public Sub BeginSort()
            sortLock += 1
        End Sub

        Public Sub EndSort()
            sortLock -= 1
            SortChanged()
        End Sub

        Public Sub ClearSorting()
            For Each c In Columns.List
                c.ClearSortOrder()
            Next
            SortChanged()
        End Sub

        ''' <summary>Sets each column's Width to fit its caption and the texts of its cells.</summary>
        Public Sub BestFitColumns()
            If _gridControl Is Nothing Then Return
            Dim font = _gridControl.Grid.Font
            For Each c In Columns.List
                Dim texts = rows.Select(Function(o) If(c.Prop?.GetValue(o), "").ToString()).Concat({c.Caption})
                c.Width = texts.Max(Function(t) TextRenderer.MeasureText(t, font).Width) + 8
            Next
        End Sub

        Public Sub PostEditor()
            _gridControl?.Grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        Public Sub UpdateCurrentRow()
            _gridControl?.Grid.EndEdit()
        End Sub

        Public Sub RefreshData()
            Load(False)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
