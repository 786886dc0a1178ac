' Stand-in for Telerik.Web.UI: RadGrid, a data grid with bound and template columns, paging, a
' filter row, row selection and row click, and the NeedDataSource binding of the library. Its items
' keep their cells' text in view state, so a postback sees the rows the browser showed. As in the
' library, a data item's Cells start with the (hidden) expand and row indicator cells, then one cell
' per column.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    ''' <summary>
    ''' The grid binds its rows in CreateChildControls. Data comes from NeedDataSource or an
    ''' assigned DataSource, and each column's Passes filter and then PageOf's paging narrow the
    ''' records before cells are filled. Column headers, visibility and filter settings travel in
    ''' the grid's own view state pair. On postback, LoadPostData reads the hidden state input and
    ''' the filter inputs before RaisePostBackEvent handles RowClick, Page or Filter, and those last
    ''' two rebind. RenderContents writes the current texts, visibility and selection onto the rows
    ''' just before they are rendered.
    ''' </summary>
    Public Enum GridRebindReason
        InitialLoad
        ExplicitRebind
        PostBackEvent
    End Enum

    Public Enum GridKnownFunction
        NoFilter
        Contains
        DoesNotContain
        StartsWith
        EndsWith
        EqualTo
        NotEqualTo
        GreaterThan
        LessThan
        GreaterThanOrEqualTo
        LessThanOrEqualTo
        IsEmpty
        NotIsEmpty
        IsNull
        NotIsNull
    End Enum

#Region "Event arguments"

    Public Class GridNeedDataSourceEventArgs
        Inherits EventArgs

        Public Sub New(reason As GridRebindReason)
            RebindReason = reason
        End Sub

        Public ReadOnly Property RebindReason As GridRebindReason
    End Class

    Public Delegate Sub GridNeedDataSourceEventHandler(sender As Object, e As GridNeedDataSourceEventArgs)

    Public Class GridCommandEventArgs
        Inherits CommandEventArgs

        Public Sub New(item As GridItem, commandSource As Object, commandName As String, commandArgument As Object)
            MyBase.New(commandName, commandArgument)
            Me.Item = item
            Me.CommandSource = commandSource
        End Sub

        Public ReadOnly Property Item As GridItem
        Public ReadOnly Property CommandSource As Object
        Public Property Canceled As Boolean
    End Class

    Public Delegate Sub GridCommandEventHandler(sender As Object, e As GridCommandEventArgs)

    Public Class GridDetailTableDataBindEventArgs
        Inherits EventArgs

        Public Sub New(detailTableView As GridTableView)
            Me.DetailTableView = detailTableView
        End Sub

        Public ReadOnly Property DetailTableView As GridTableView
    End Class

    Public Delegate Sub GridDetailTableDataBindEventHandler(sender As Object, e As GridDetailTableDataBindEventArgs)

#End Region

#Region "Columns"

    Public MustInherit Class GridColumn
        Private _uniqueName As String

        Public Property HeaderText As String = ""
        ''' <summary>The field of the data item the column shows (and filters).</summary>
        Public Property DataField As String = ""
        ''' <summary>False renders the column's cells hidden (display:none); they keep their text.</summary>
        Public Property Display As Boolean = True
        ''' <summary>False leaves the column's cells out of the page; they keep their text.</summary>
        Public Property Visible As Boolean = True
        Public Property AllowFiltering As Boolean = True
        Public Property CurrentFilterFunction As GridKnownFunction = GridKnownFunction.NoFilter
        Public Property CurrentFilterValue As String = ""

        ''' <summary>The column's name for item(uniqueName); the DataField unless set.</summary>
        Public Property UniqueName As String
            Get
                Return If(String.IsNullOrEmpty(_uniqueName), DataField, _uniqueName)
            End Get
            Set(value As String)
                _uniqueName = value
            End Set
        End Property

        Friend Function GetValue(dataItem As Object) As Object
            If dataItem Is Nothing OrElse String.IsNullOrEmpty(DataField) Then Return Nothing
            Return DataBinder.Eval(dataItem, DataField)
        End Function

        ''' <summary>Prepares a data cell (both when binding and when rebuilding after a postback).</summary>
        Friend Overridable Sub InitializeCell(cell As TableCell)
        End Sub

        ''' <summary>Fills a data cell from the data item (after the cell is in the page).</summary>
        Friend Overridable Sub BindCell(cell As TableCell, dataItem As Object)
        End Sub

        Friend Function SaveState() As Object
            Return New Object() {HeaderText, Display, Visible, CInt(CurrentFilterFunction), CurrentFilterValue}
        End Function

        Friend Sub LoadState(state As Object)
            Dim o As Object() = CType(state, Object())
            HeaderText = CStr(o(0))
            Display = CBool(o(1))
            Visible = CBool(o(2))
            CurrentFilterFunction = CType(o(3), GridKnownFunction)
            CurrentFilterValue = CStr(o(4))
        End Sub

        ''' <summary>Whether a data item passes the column's current filter.</summary>
        Friend Function Passes(dataItem As Object) As Boolean
            If CurrentFilterFunction = GridKnownFunction.NoFilter OrElse String.IsNullOrEmpty(DataField) Then Return True
            Dim value As Object = GetValue(dataItem)
            Dim isNull As Boolean = value Is Nothing OrElse TypeOf value Is DBNull
            Dim text As String = If(isNull, "", Convert.ToString(value, CultureInfo.CurrentCulture))
            Dim v As String = If(CurrentFilterValue, "")
            Select Case CurrentFilterFunction
                Case GridKnownFunction.IsNull : Return isNull
                Case GridKnownFunction.NotIsNull : Return Not isNull
                Case GridKnownFunction.IsEmpty : Return text = ""
                Case GridKnownFunction.NotIsEmpty : Return text <> ""
            End Select
            If v = "" Then Return True
            Select Case CurrentFilterFunction
                Case GridKnownFunction.Contains : Return text.IndexOf(v, StringComparison.CurrentCultureIgnoreCase) >= 0
                Case GridKnownFunction.DoesNotContain : Return text.IndexOf(v, StringComparison.CurrentCultureIgnoreCase) < 0
                Case GridKnownFunction.StartsWith : Return text.StartsWith(v, StringComparison.CurrentCultureIgnoreCase)
                Case GridKnownFunction.EndsWith : Return text.EndsWith(v, StringComparison.CurrentCultureIgnoreCase)
            End Select
            Dim c As Integer = Compare(value, text, v)
            Select Case CurrentFilterFunction
                Case GridKnownFunction.EqualTo : Return c = 0
                Case GridKnownFunction.NotEqualTo : Return c <> 0
                Case GridKnownFunction.GreaterThan : Return c > 0
                Case GridKnownFunction.LessThan : Return c < 0
                Case GridKnownFunction.GreaterThanOrEqualTo : Return c >= 0
                Case GridKnownFunction.LessThanOrEqualTo : Return c <= 0
            End Select
            Return True
        End Function

        ''' <summary>Compares as the value's own type (numbers, dates) where the filter text converts to it, else as text.</summary>
        Private Shared Function Compare(value As Object, text As String, filter As String) As Integer
            If TypeOf value Is IComparable AndAlso Not TypeOf value Is String Then
                Try
                    Return CType(value, IComparable).CompareTo(Convert.ChangeType(filter, value.GetType(), CultureInfo.CurrentCulture))
                Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                End Try
            End If
            Return String.Compare(text, filter, StringComparison.CurrentCultureIgnoreCase)
        End Function
    End Class

    ''' <summary>A column showing a field as text (formatted by DataFormatString, HTML-encoded with HtmlEncode).</summary>
    Public Class GridBoundColumn
        Inherits GridColumn

        Public Property DataFormatString As String = ""
        Public Property HtmlEncode As Boolean

        Friend Overrides Sub BindCell(cell As TableCell, dataItem As Object)
            Dim value As Object = GetValue(dataItem)
            Dim text As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then
                text = ""
            ElseIf DataFormatString <> "" Then
                text = String.Format(CultureInfo.CurrentCulture, DataFormatString, value)
            Else
                text = Convert.ToString(value, CultureInfo.CurrentCulture)
            End If
            cell.Text = If(HtmlEncode, HttpUtility.HtmlEncode(text), text)
        End Sub
    End Class

    ''' <summary>A column showing its ItemTemplate, bound to the row's data item.</summary>
    <ParseChildren(True)>
    Public Class GridTemplateColumn
        Inherits GridColumn

        <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(GridDataItem)), Browsable(False)>
        Public Property ItemTemplate As ITemplate

        Friend Overrides Sub InitializeCell(cell As TableCell)
            If ItemTemplate IsNot Nothing Then ItemTemplate.InstantiateIn(cell)
        End Sub
    End Class

    Public Class GridColumnCollection
        Inherits List(Of GridColumn)
    End Class

#End Region

#Region "Items"

    Public Class GridItem
        Inherits TableRow
        Implements INamingContainer

        Public Sub New(ownerTableView As GridTableView, itemIndex As Integer)
            Me.OwnerTableView = ownerTableView
            Me.ItemIndex = itemIndex
        End Sub

        Public ReadOnly Property OwnerTableView As GridTableView
        Public ReadOnly Property ItemIndex As Integer
        Public Overridable Property DataItem As Object

        Public Overridable Property Selected As Boolean
            Get
                Return CType(If(ViewState("Selected"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("Selected") = value
            End Set
        End Property

        ''' <summary>Whether the item is in edit mode.</summary>
        Public Property Edit As Boolean
            Get
                ' Edit is only kept in view state here: unlike RadGrid, setting it and rebinding
                ' renders no edit form for the item.
                Return CType(If(ViewState("Edit"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("Edit") = value
            End Set
        End Property
    End Class

    Public Class GridEditableItem
        Inherits GridItem

        Public Sub New(ownerTableView As GridTableView, itemIndex As Integer)
            MyBase.New(ownerTableView, itemIndex)
        End Sub
    End Class

    Public Class GridDataItem
        Inherits GridEditableItem
        Implements IDataItemContainer

        Private ReadOnly _cells As New Dictionary(Of String, TableCell)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ownerTableView As GridTableView, itemIndex As Integer)
            MyBase.New(ownerTableView, itemIndex)
        End Sub

        ''' <summary>The cell of the column with that UniqueName.</summary>
        Default Public ReadOnly Property Item(columnUniqueName As String) As TableCell
            Get
                Return _cells(columnUniqueName)
            End Get
        End Property

        Friend Sub MapCell(uniqueName As String, cell As TableCell)
            If Not String.IsNullOrEmpty(uniqueName) Then _cells(uniqueName) = cell
        End Sub

        Friend Property DataKeyValues As String()
            Get
                Return CType(ViewState("DataKeys"), String())
            End Get
            Set(value As String())
                ViewState("DataKeys") = value
            End Set
        End Property

        Private ReadOnly Property IDataItemContainer_DataItem As Object Implements IDataItemContainer.DataItem
            Get
                Return DataItem
            End Get
        End Property

        Private ReadOnly Property IDataItemContainer_DataItemIndex As Integer Implements IDataItemContainer.DataItemIndex
            Get
                Return ItemIndex
            End Get
        End Property

        Private ReadOnly Property IDataItemContainer_DisplayIndex As Integer Implements IDataItemContainer.DisplayIndex
            Get
                Return ItemIndex
            End Get
        End Property
    End Class

    Public Class GridHeaderItem
        Inherits GridItem

        Public Sub New(ownerTableView As GridTableView)
            MyBase.New(ownerTableView, -1)
        End Sub
    End Class

    ''' <summary>The filter row: per column a filter function and a value; Enter or a new function applies them.</summary>
    Public Class GridFilteringItem
        Inherits GridItem

        Public Sub New(ownerTableView As GridTableView)
            MyBase.New(ownerTableView, -1)
        End Sub

        Friend Property Shown As Boolean

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            Dim grid As RadGrid = OwnerTableView.OwnerGrid
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rgFilterRow")
            If Not Shown Then writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
            writer.RenderBeginTag(HtmlTextWriterTag.Tr)
            Dim cols As GridColumnCollection = OwnerTableView.Columns
            For i As Integer = 0 To cols.Count - 1
                Dim col As GridColumn = cols(i)
                If Not col.Visible Then Continue For
                If Not col.Display Then writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
                writer.RenderBeginTag(HtmlTextWriterTag.Td)
                If col.AllowFiltering AndAlso col.DataField <> "" Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, grid.UniqueID & "$fn" & i)
                    writer.AddAttribute("onchange", "RadStub.gridFilter(this);")
                    writer.RenderBeginTag(HtmlTextWriterTag.Select)
                    For Each item As RadMenuItem In grid.FilterMenu.Items
                        writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value)
                        If item.Value = col.CurrentFilterFunction.ToString() Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                        writer.RenderBeginTag(HtmlTextWriterTag.Option)
                        writer.WriteEncodedText(item.Text)
                        writer.RenderEndTag()
                    Next
                    writer.RenderEndTag()
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, grid.UniqueID & "$flt" & i)
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, col.CurrentFilterValue)
                    writer.AddAttribute("onkeydown", "return RadStub.gridFilterKey(this,event);")
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()
                End If
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub
    End Class

    Public Class GridNoRecordsItem
        Inherits GridItem

        Public Sub New(ownerTableView As GridTableView)
            MyBase.New(ownerTableView, -1)
        End Sub
    End Class

    Public Class GridDataItemCollection
        Inherits List(Of GridDataItem)
    End Class

    Public Class GridItemCollection
        Inherits List(Of GridItem)
    End Class

#End Region

#Region "Table view and settings"

    ''' <summary>The grid's table: its columns, its items and the text shown without records.</summary>
    <ParseChildren(True)>
    Public Class GridTableView
        Private ReadOnly _columns As New GridColumnCollection
        Private ReadOnly _items As New GridDataItemCollection

        Friend Property OwnerGrid As RadGrid

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Items As GridDataItemCollection
            Get
                If OwnerGrid IsNot Nothing Then OwnerGrid.EnsureItems()
                Return _items
            End Get
        End Property

        Friend ReadOnly Property ItemList As GridDataItemCollection
            Get
                Return _items
            End Get
        End Property

        Public Property NoMasterRecordsText As String = "No records to display."

        ''' <summary>Fields of the data item each row carries to the browser (getDataKeyValue).</summary>
        <TypeConverter(GetType(StringArrayConverter))>
        Public Property ClientDataKeyNames As String() = New String() {}

        ''' <summary>
        ''' A plain flag in this stub; unlike RadGrid, setting it and rebinding shows no insert
        ''' item.
        ''' </summary>
        Public Property IsItemInserted As Boolean

        ''' <summary>Raises the grid's ItemCommand with the command name "Delete" for the item.</summary>
        Public Sub PerformDelete(item As GridEditableItem)
            If OwnerGrid IsNot Nothing Then OwnerGrid.RaiseItemCommand(New GridCommandEventArgs(item, Me, "Delete", item.ItemIndex))
        End Sub
    End Class

    Public Class GridGroupPanel
        Public Property Text As String = ""
    End Class

    ''' <summary>The filter functions offered in the filter row (Value: the function, Text: its caption).</summary>
    Public Class GridFilterMenu
        Inherits RadContextMenu

        Public Sub New()
            For Each f As GridKnownFunction In [Enum].GetValues(GetType(GridKnownFunction))
                Items.Add(New RadMenuItem(f.ToString()) With {.Value = f.ToString()})
            Next
        End Sub
    End Class

    Public Class GridClientSelecting
        Public Property AllowRowSelect As Boolean
    End Class

    Public Class GridClientEvents
        ''' <summary>The script function called on a row's right click: (sender, args) with get_gridDataItem(), get_domEvent().</summary>
        Public Property OnRowContextMenu As String = ""
    End Class

    <ParseChildren(True)>
    Public Class GridClientSettings
        Private ReadOnly _selecting As New GridClientSelecting
        Private ReadOnly _events As New GridClientEvents

        ''' <summary>A row click posts back and raises ItemCommand with the command name "RowClick".</summary>
        Public Property EnablePostBackOnRowClick As Boolean

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Selecting As GridClientSelecting
            Get
                Return _selecting
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property ClientEvents As GridClientEvents
            Get
                Return _events
            End Get
        End Property
    End Class

#End Region

    ''' <summary>
    ''' The data grid. It asks for its data by NeedDataSource (on its first showing, on Rebind, on paging and
    ''' filtering) or binds the DataSource it was given.
    ''' </summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadGrid
        Inherits CompositeDataBoundControl
        Implements IPostBackEventHandler, IPostBackDataHandler

        Private _master As GridTableView
        Private ReadOnly _groupPanel As New GridGroupPanel
        Private _filterMenu As GridFilterMenu
        Private ReadOnly _clientSettings As New GridClientSettings
        Private _header As GridHeaderItem
        Private _filterItem As GridFilteringItem
        Private _noRecords As GridNoRecordsItem
        Private _filterShown As Boolean
        Private _boundNow As Boolean

        Public Event NeedDataSource As GridNeedDataSourceEventHandler
        Public Event ItemCommand As GridCommandEventHandler
        Public Event SelectedIndexChanged As EventHandler
        ''' <summary>
        ''' Declared but never raised in this stub, which has no detail tables; RadGrid raises it
        ''' when a detail table view needs its data.
        ''' </summary>
        Public Event DetailTableDataBind As GridDetailTableDataBindEventHandler

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property MasterTableView As GridTableView
            Get
                If _master Is Nothing Then _master = New GridTableView With {.OwnerGrid = Me}
                Return _master
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property ClientSettings As GridClientSettings
            Get
                Return _clientSettings
            End Get
        End Property

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return MasterTableView.Columns
            End Get
        End Property

        Public ReadOnly Property Items As GridDataItemCollection
            Get
                Return MasterTableView.Items
            End Get
        End Property

        Public ReadOnly Property SelectedItems As GridItemCollection
            Get
                Dim list As New GridItemCollection
                list.AddRange(Items.Where(Function(i) i.Selected))
                Return list
            End Get
        End Property

        Public ReadOnly Property GroupPanel As GridGroupPanel
            Get
                Return _groupPanel
            End Get
        End Property

        Public ReadOnly Property FilterMenu As GridFilterMenu
            Get
                If _filterMenu Is Nothing Then _filterMenu = New GridFilterMenu
                Return _filterMenu
            End Get
        End Property

        Public Property AllowPaging As Boolean
            Get
                Return CType(If(ViewState("AllowPaging"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("AllowPaging") = value
            End Set
        End Property

        Public Property PageSize As Integer
            Get
                Return CType(If(ViewState("PageSize"), 10), Integer)
            End Get
            Set(value As Integer)
                ViewState("PageSize") = Math.Max(1, value)
            End Set
        End Property

        Private Property CurrentPageIndex As Integer
            Get
                Return CType(If(ViewState("CurrentPageIndex"), 0), Integer)
            End Get
            Set(value As Integer)
                ViewState("CurrentPageIndex") = Math.Max(0, value)
            End Set
        End Property

        Private ReadOnly Property PageCount As Integer
            Get
                Return CType(If(ViewState("PageCount"), 1), Integer)
            End Get
        End Property

        Public Property AllowFilteringByColumn As Boolean
            Get
                Return CType(If(ViewState("AllowFilteringByColumn"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("AllowFilteringByColumn") = value
            End Set
        End Property

        ''' <summary>Raises NeedDataSource and binds the grid again.</summary>
        Public Sub Rebind()
            Rebind(GridRebindReason.ExplicitRebind)
        End Sub

        Private Sub Rebind(reason As GridRebindReason)
            RaiseEvent NeedDataSource(Me, New GridNeedDataSourceEventArgs(reason))
            DataBind()
        End Sub

        Friend Sub EnsureItems()
            EnsureChildControls()
        End Sub

        Friend Sub RaiseItemCommand(e As GridCommandEventArgs)
            RaiseEvent ItemCommand(Me, e)
        End Sub

#Region "Items"

        Protected Overrides Function CreateChildControls(dataSource As IEnumerable, dataBinding As Boolean) As Integer
            Controls.Clear()
            Dim view As GridTableView = MasterTableView
            Dim cols As GridColumnCollection = view.Columns
            view.ItemList.Clear()
            Dim table As New Table With {.CssClass = "rgMasterTable"}
            Controls.Add(table)

            _header = New GridHeaderItem(view) With {.TableSection = TableRowSection.TableHeader}
            AddCells(_header, cols, True)
            table.Rows.Add(_header)
            _filterItem = Nothing
            If AllowFilteringByColumn Then
                _filterItem = New GridFilteringItem(view) With {.TableSection = TableRowSection.TableHeader}
                table.Rows.Add(_filterItem)
            End If

            Dim records As New List(Of Object)
            If dataSource IsNot Nothing Then
                For Each r As Object In dataSource
                    records.Add(r)
                Next
            End If
            If dataBinding Then records = PageOf(records.Where(Function(r) cols.All(Function(c) c.Passes(r))).ToList())

            For i As Integer = 0 To records.Count - 1
                Dim item As New GridDataItem(view, i) With {.TableSection = TableRowSection.TableBody}
                AddCells(item, cols, False)
                table.Rows.Add(item)
                view.ItemList.Add(item)
                If dataBinding Then
                    Dim record As Object = records(i)
                    item.DataItem = record
                    For c As Integer = 0 To cols.Count - 1
                        cols(c).BindCell(item.Cells(c + 2), record)
                    Next
                    If view.ClientDataKeyNames.Length > 0 Then
                        item.DataKeyValues = view.ClientDataKeyNames.Select(Function(k) Convert.ToString(DataBinder.Eval(record, k), CultureInfo.InvariantCulture)).ToArray()
                    End If
                    item.DataBind()
                End If
            Next

            _noRecords = Nothing
            If records.Count = 0 Then
                _noRecords = New GridNoRecordsItem(view) With {.TableSection = TableRowSection.TableBody}
                _noRecords.Cells.Add(New TableCell With {.ColumnSpan = Math.Max(1, cols.Count)})
                table.Rows.Add(_noRecords)
            End If
            If dataBinding Then
                _boundNow = True
                ViewState("Bound") = True
            End If
            Return records.Count
        End Function

        ''' <summary>The expand and row indicator cells (hidden), then a cell per column.</summary>
        Private Shared Sub AddCells(item As GridItem, cols As GridColumnCollection, header As Boolean)
            For i As Integer = 0 To 1
                item.Cells.Add(If(header, New TableHeaderCell With {.Visible = False}, New TableCell With {.Visible = False}))
            Next
            Dim data As GridDataItem = TryCast(item, GridDataItem)
            For Each col As GridColumn In cols
                Dim cell As TableCell = If(header, New TableHeaderCell, New TableCell)
                item.Cells.Add(cell)
                If data IsNot Nothing Then
                    data.MapCell(col.UniqueName, cell)
                    col.InitializeCell(cell)
                End If
            Next
        End Sub

        Private Function PageOf(records As List(Of Object)) As List(Of Object)
            Dim pages As Integer = If(AllowPaging, Math.Max(1, CInt(Math.Ceiling(records.Count / PageSize))), 1)
            ViewState("PageCount") = pages
            If Not AllowPaging Then Return records
            If CurrentPageIndex >= pages Then CurrentPageIndex = pages - 1
            Return records.Skip(CurrentPageIndex * PageSize).Take(PageSize).ToList()
        End Function

#End Region

#Region "State and postback"

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), Columns.Select(Function(c) c.SaveState()).ToArray())
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim p As Pair = TryCast(savedState, Pair)
            If p Is Nothing Then
                MyBase.LoadViewState(savedState)
                Return
            End If
            MyBase.LoadViewState(p.First)
            Dim states As Object() = CType(p.Second, Object())
            For i As Integer = 0 To Math.Min(states.Length, Columns.Count) - 1
                Columns(i).LoadState(states(i))
            Next
        End Sub

        ''' <summary>Takes the row selected in the browser, whether the filter row is shown and the filter inputs.</summary>
        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            EnsureChildControls()
            Dim state As String() = If(postCollection(UniqueID), "").Split("|"c)
            _filterShown = state.Length > 1 AndAlso state(1) = "1"
            For i As Integer = 0 To Columns.Count - 1
                Dim value As String = postCollection(UniqueID & "$flt" & i)
                If value IsNot Nothing Then Columns(i).CurrentFilterValue = value
                Dim fn As GridKnownFunction
                If [Enum].TryParse(postCollection(UniqueID & "$fn" & i), fn) Then Columns(i).CurrentFilterFunction = fn
            Next
            Dim sel As Integer
            Dim items As GridDataItemCollection = MasterTableView.ItemList
            If Integer.TryParse(state(0), sel) AndAlso sel >= 0 AndAlso sel < items.Count AndAlso Not items(sel).Selected Then
                SelectOnly(items(sel))
                Return True
            End If
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub SelectOnly(item As GridDataItem)
            For Each i As GridDataItem In MasterTableView.ItemList
                i.Selected = i Is item
            Next
        End Sub

        ''' <summary>RowClick$index, Page$index or Filter.</summary>
        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            EnsureChildControls()
            Dim parts As String() = If(eventArgument, "").Split("$"c)
            Dim index As Integer
            Select Case parts(0)
                Case "RowClick"
                    If parts.Length < 2 OrElse Not Integer.TryParse(parts(1), index) OrElse index < 0 OrElse index >= Items.Count Then Return
                    SelectOnly(Items(index))
                    RaiseEvent ItemCommand(Me, New GridCommandEventArgs(Items(index), Me, "RowClick", index))
                Case "Page"
                    If parts.Length < 2 OrElse Not Integer.TryParse(parts(1), index) Then Return
                    Dim e As New GridCommandEventArgs(Nothing, Me, "Page", index)
                    RaiseEvent ItemCommand(Me, e)
                    If e.Canceled Then Return
                    ' Only ItemCommand is raised for paging here; RadGrid also has a
                    ' PageIndexChanged event, which this stub never raises.
                    CurrentPageIndex = index
                    Rebind(GridRebindReason.PostBackEvent)
                Case "Filter"
                    ' The command argument is an empty string in this stub; RadGrid passes a Pair
                    ' of the filter function and the column's UniqueName for a Filter command.
                    Dim e As New GridCommandEventArgs(_filterItem, Me, "Filter", "")
                    RaiseEvent ItemCommand(Me, e)
                    If e.Canceled Then Return
                    _filterShown = True
                    CurrentPageIndex = 0
                    Rebind(GridRebindReason.PostBackEvent)
            End Select
        End Sub

#End Region

#Region "Rendering"

        Protected Overrides Sub OnPreRender(e As EventArgs)
            ' Shown the first time without having been bound: ask for the data now.
            If Not _boundNow AndAlso ViewState("Bound") Is Nothing Then Rebind(GridRebindReason.InitialLoad)
            EnsureChildControls()
            StubScript.Startup(Page, Me, "", "RadStub.grid(" & StubScript.Js(ClientID) & ");")
            MyBase.OnPreRender(e)
        End Sub

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim own As String = CssClass
            CssClass = Trim("RadGrid " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
            writer.AddAttribute("data-uid", UniqueID)
            If ClientSettings.EnablePostBackOnRowClick Then writer.AddAttribute("data-rowpb", "1")
            If ClientSettings.Selecting.AllowRowSelect Then writer.AddAttribute("data-rowsel", "1")
            If ClientSettings.ClientEvents.OnRowContextMenu <> "" Then writer.AddAttribute("data-rowmenu", ClientSettings.ClientEvents.OnRowContextMenu)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim view As GridTableView = MasterTableView
            Dim cols As GridColumnCollection = view.Columns
            Dim items As GridDataItemCollection = view.ItemList
            Dim selected As GridDataItem = items.FirstOrDefault(Function(i) i.Selected)
            Dim filterShown As Boolean = _filterShown OrElse cols.Any(Function(c) c.CurrentFilterFunction <> GridKnownFunction.NoFilter)

            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_state")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, If(selected Is Nothing, "", selected.ItemIndex.ToString()) & "|" & If(filterShown, "1", ""))
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()

            ' Texts and column visibility as they stand now.
            If _header IsNot Nothing Then
                For c As Integer = 0 To cols.Count - 1
                    _header.Cells(c + 2).Text = HttpUtility.HtmlEncode(cols(c).HeaderText)
                Next
                ShowColumns(_header, cols)
            End If
            If _filterItem IsNot Nothing Then _filterItem.Shown = filterShown
            If _noRecords IsNot Nothing Then _noRecords.Cells(0).Text = HttpUtility.HtmlEncode(view.NoMasterRecordsText)
            For Each item As GridDataItem In items
                ShowColumns(item, cols)
                item.CssClass = If(item.ItemIndex Mod 2 = 0, "rgRow", "rgAltRow") & If(item.Selected, " rgSelectedRow", "")
                item.Attributes("data-index") = item.ItemIndex.ToString()
                item.Attributes("onclick") = "RadStub.gridRowClick(this);"
                If ClientSettings.ClientEvents.OnRowContextMenu <> "" Then item.Attributes("oncontextmenu") = "return RadStub.gridRowContext(this,event);"
                Dim keys As String() = item.DataKeyValues
                If keys IsNot Nothing Then
                    For k As Integer = 0 To Math.Min(keys.Length, view.ClientDataKeyNames.Length) - 1
                        item.Attributes("data-key-" & view.ClientDataKeyNames(k)) = keys(k)
                    Next
                End If
            Next
            RenderChildren(writer)

            If AllowPaging AndAlso PageCount > 1 Then
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rgPager")
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                For p As Integer = 0 To PageCount - 1
                    If p = CurrentPageIndex Then
                        writer.AddAttribute(HtmlTextWriterAttribute.Class, "rgCurrentPage")
                        writer.RenderBeginTag(HtmlTextWriterTag.Span)
                    Else
                        writer.AddAttribute(HtmlTextWriterAttribute.Href, Page.ClientScript.GetPostBackClientHyperlink(Me, "Page$" & p))
                        writer.RenderBeginTag(HtmlTextWriterTag.A)
                    End If
                    writer.Write(p + 1)
                    writer.RenderEndTag()
                    writer.Write(" ")
                Next
                writer.RenderEndTag()
            End If
        End Sub

        Private Shared Sub ShowColumns(item As GridItem, cols As GridColumnCollection)
            For c As Integer = 0 To cols.Count - 1
                Dim cell As TableCell = item.Cells(c + 2)
                cell.Visible = cols(c).Visible
                If cols(c).Display Then cell.Style.Remove("display") Else cell.Style("display") = "none"
            Next
        End Sub

#End Region

    End Class

End Namespace
