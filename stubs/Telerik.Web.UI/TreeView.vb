' Stand-in for Telerik.Web.UI: the tree view with its nodes, check boxes, expand on demand and
' node context menu. Nodes are kept in view state; the browser toggles loaded nodes itself and posts
' back for a click (NodeClick), an expand on demand (NodeExpand) and a context menu item
' (ContextMenuItemClick).
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    Public Enum TreeNodeExpandMode
        ClientSide
        ServerSide
        ServerSideCallBack
        WebService
    End Enum

    Public Class RadTreeNode
        Private _nodes As RadTreeNodeCollection

        Public Sub New()
        End Sub

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub

        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property ImageUrl As String = ""
        ''' <summary>Whether the node shows a check box when the tree has CheckBoxes.</summary>
        Public Property Checkable As Boolean = True
        Public Property Checked As Boolean
        Public Property Expanded As Boolean
        Public Property Selected As Boolean
        ''' <summary>Whether a click on the node posts back (NodeClick).</summary>
        Public Property PostBack As Boolean = True
        Public Property ExpandMode As TreeNodeExpandMode = TreeNodeExpandMode.ClientSide
        Public Property EnableContextMenu As Boolean = True

        ''' <summary>The parent node, Nothing for a root node.</summary>
        Public ReadOnly Property Parent As RadTreeNode
            Get
                Return If(Container Is Nothing, Nothing, Container.ParentNode)
            End Get
        End Property

        Friend Property Container As RadTreeNodeCollection

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Nodes As RadTreeNodeCollection
            Get
                If _nodes Is Nothing Then _nodes = New RadTreeNodeCollection(Me)
                Return _nodes
            End Get
        End Property

        ''' <summary>
        ''' This member is Friend here, so only code inside the stub can reach it; the Telerik
        ''' RadTreeNode exposes TreeView as a public property.
        ''' </summary>
        Friend ReadOnly Property TreeView As RadTreeView
            Get
                Return If(Container Is Nothing, Nothing, Container.TreeView)
            End Get
        End Property
    End Class

    Public Class RadTreeNodeCollection
        Inherits System.Collections.ObjectModel.Collection(Of RadTreeNode)

        Friend Sub New(parent As RadTreeNode)
            ParentNode = parent
        End Sub

        Friend Sub New(tree As RadTreeView)
            _tree = tree
        End Sub

        Private ReadOnly _tree As RadTreeView
        Friend ReadOnly Property ParentNode As RadTreeNode

        Friend ReadOnly Property TreeView As RadTreeView
            Get
                Return If(_tree, If(ParentNode Is Nothing, Nothing, ParentNode.TreeView))
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As RadTreeNode)
            item.Container = Me
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Container = Nothing
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each n As RadTreeNode In Me
                n.Container = Nothing
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class RadTreeNodeEventArgs
        Inherits EventArgs

        Public Sub New(node As RadTreeNode)
            Me.Node = node
        End Sub

        Public ReadOnly Property Node As RadTreeNode
    End Class

    Public Delegate Sub RadTreeViewEventHandler(sender As Object, e As RadTreeNodeEventArgs)

    Public Class RadTreeViewContextMenuEventArgs
        Inherits EventArgs

        Public Sub New(node As RadTreeNode, menuItem As RadMenuItem)
            Me.Node = node
            Me.MenuItem = menuItem
        End Sub

        Public ReadOnly Property Node As RadTreeNode
        Public ReadOnly Property MenuItem As RadMenuItem
    End Class

    Public Delegate Sub RadTreeViewContextMenuEventHandler(sender As Object, e As RadTreeViewContextMenuEventArgs)

    ''' <summary>A context menu of the nodes of a RadTreeView (declared in its ContextMenus).</summary>
    Public Class RadTreeViewContextMenu
        Inherits RadContextMenu

        Friend Property Tree As RadTreeView

        Protected Overrides Function ItemClickScript(path As String) As String
            If Tree Is Nothing Then Return MyBase.ItemClickScript(path)
            Return "return RadStub.treeMenuClick(this," & StubScript.Js(Tree.UniqueID) & "," & StubScript.Js(path) & ");"
        End Function
    End Class

    Public Class RadTreeViewContextMenuCollection
        Inherits List(Of RadTreeViewContextMenu)
    End Class

    ''' <summary>A tree of nodes; with CheckBoxes its checkable nodes show check boxes.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadTreeView
        Inherits WebControl
        Implements IPostBackEventHandler, IPostBackDataHandler

        Private ReadOnly _nodes As RadTreeNodeCollection
        Private ReadOnly _menus As New RadTreeViewContextMenuCollection

        Public Event NodeClick As RadTreeViewEventHandler
        Public Event NodeExpand As RadTreeViewEventHandler
        Public Event ContextMenuItemClick As RadTreeViewContextMenuEventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
            _nodes = New RadTreeNodeCollection(Me)
        End Sub

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Nodes As RadTreeNodeCollection
            Get
                Return _nodes
            End Get
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property ContextMenus As RadTreeViewContextMenuCollection
            Get
                Return _menus
            End Get
        End Property

        Public Property CheckBoxes As Boolean
            Get
                Return CType(If(ViewState("CheckBoxes"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("CheckBoxes") = value
            End Set
        End Property

        ''' <summary>Every node, depth first.</summary>
        Private Function GetAllNodes() As IList(Of RadTreeNode)
            Dim list As New List(Of RadTreeNode)
            Walk(_nodes, Sub(n, p) list.Add(n))
            Return list
        End Function

        Public ReadOnly Property CheckedNodes As IList(Of RadTreeNode)
            Get
                Return GetAllNodes().Where(Function(n) n.Checked).ToList()
            End Get
        End Property

        Public Function FindNodeByValue(value As String) As RadTreeNode
            Return GetAllNodes().FirstOrDefault(Function(n) n.Value = value)
        End Function

        Private Shared Sub Walk(nodes As RadTreeNodeCollection, action As Action(Of RadTreeNode, String), Optional prefix As String = "")
            For i As Integer = 0 To nodes.Count - 1
                Dim path As String = prefix & i
                action(nodes(i), path)
                Walk(nodes(i).Nodes, action, path & ":")
            Next
        End Sub

        ''' <summary>The node at an index path such as "0:2:1".</summary>
        Private Function NodeAt(path As String) As RadTreeNode
            Dim nodes As RadTreeNodeCollection = _nodes
            Dim node As RadTreeNode = Nothing
            For Each part As String In path.Split(":"c)
                Dim i As Integer
                If Not Integer.TryParse(part, i) OrElse i < 0 OrElse i >= nodes.Count Then Return Nothing
                node = nodes(i)
                nodes = node.Nodes
            Next
            Return node
        End Function

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            EnsureChildControls()
        End Sub

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            For Each m As RadTreeViewContextMenu In _menus
                m.Tree = Me
                Controls.Add(m)
            Next
        End Sub

#Region "State"

        Private Shared Function SaveNodes(nodes As RadTreeNodeCollection) As Object()
            Dim list As New List(Of Object)
            For Each n As RadTreeNode In nodes
                list.Add(New Object() {n.Text, n.Value, n.ImageUrl, n.Checkable, n.Checked, n.Expanded, n.Selected, n.PostBack,
                                       CInt(n.ExpandMode), n.EnableContextMenu, SaveNodes(n.Nodes)})
            Next
            Return list.ToArray()
        End Function

        Private Shared Sub LoadNodes(nodes As RadTreeNodeCollection, state As Object())
            nodes.Clear()
            For Each o As Object() In state
                Dim n As New RadTreeNode(CStr(o(0)), CStr(o(1))) With {.ImageUrl = CStr(o(2)), .Checkable = CBool(o(3)), .Checked = CBool(o(4)),
                    .Expanded = CBool(o(5)), .Selected = CBool(o(6)), .PostBack = CBool(o(7)), .ExpandMode = CType(o(8), TreeNodeExpandMode),
                    .EnableContextMenu = CBool(o(9))}
                nodes.Add(n)
                LoadNodes(n.Nodes, CType(o(10), Object()))
            Next
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), SaveNodes(_nodes))
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim p As Pair = TryCast(savedState, Pair)
            If p Is Nothing Then
                MyBase.LoadViewState(savedState)
                Return
            End If
            MyBase.LoadViewState(p.First)
            LoadNodes(_nodes, CType(p.Second, Object()))
        End Sub

        ''' <summary>Takes the expanded nodes (the hidden field) and the checked ones (the check boxes) from the form.</summary>
        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim expanded As New HashSet(Of String)(If(postCollection(UniqueID), "").Split(","c))
            Dim checkedPaths As New HashSet(Of String)(If(postCollection.GetValues(UniqueID & "$c"), New String() {}))
            Dim boxes As Boolean = CheckBoxes
            Walk(_nodes, Sub(n, path)
                             If n.Nodes.Count > 0 Then n.Expanded = expanded.Contains(path)
                             If boxes AndAlso n.Checkable Then n.Checked = checkedPaths.Contains(path)
                         End Sub)
            Return False
        End Function

        ''' <summary>
        ''' This method is empty and LoadPostData returns False, so check boxes posted from the form
        ''' update Checked without raising anything. The Telerik tree has a NodeCheck event for a
        ''' node the user checks, and this stub has no such event.
        ''' </summary>
        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim parts As String() = If(eventArgument, "").Split(New Char() {":"c}, 2)
            If parts.Length < 2 Then Return
            Select Case parts(0)
                Case "Click"
                    Dim node As RadTreeNode = NodeAt(parts(1))
                    If node Is Nothing Then Return
                    Walk(_nodes, Sub(n, p) n.Selected = False)
                    node.Selected = True
                    RaiseEvent NodeClick(Me, New RadTreeNodeEventArgs(node))
                Case "Expand"
                    Dim node As RadTreeNode = NodeAt(parts(1))
                    If node Is Nothing Then Return
                    node.Expanded = True
                    RaiseEvent NodeExpand(Me, New RadTreeNodeEventArgs(node))
                Case "Ctx"
                    ' Ctx:<node path>:<menu item path>; the menu item path is the last part.
                    Dim i As Integer = parts(1).LastIndexOf(":"c)
                    If i < 0 OrElse _menus.Count = 0 Then Return
                    Dim node As RadTreeNode = NodeAt(parts(1).Substring(0, i))
                    ' Every node takes its menu item from the first context menu only. In Telerik,
                    ' a node's ContextMenuID chooses which of the tree's ContextMenus belongs to
                    ' it.
                    Dim item As RadMenuItem = _menus(0).ItemAt(parts(1).Substring(i + 1))
                    If node Is Nothing OrElse item Is Nothing OrElse Not node.EnableContextMenu Then Return
                    RaiseEvent ContextMenuItemClick(Me, New RadTreeViewContextMenuEventArgs(node, item))
            End Select
        End Sub

#End Region

#Region "Rendering"

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Register(Page)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim own As String = CssClass
            CssClass = Trim("RadTreeView " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
            writer.AddAttribute("data-uid", UniqueID)
            If _menus.Count > 0 Then writer.AddAttribute("data-menu", _menus(0).ClientID)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim expanded As New List(Of String)
            Walk(_nodes, Sub(n, p)
                             If n.Expanded AndAlso n.Nodes.Count > 0 Then expanded.Add(p)
                         End Sub)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "hidden")
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_state")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, String.Join(",", expanded))
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
            RenderNodes(writer, _nodes, "", True)
            RenderChildren(writer)
        End Sub

        Private Sub RenderNodes(writer As HtmlTextWriter, nodes As RadTreeNodeCollection, prefix As String, shown As Boolean)
            If nodes.Count = 0 Then Return
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtUL")
            If Not shown Then writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
            writer.RenderBeginTag(HtmlTextWriterTag.Ul)
            For i As Integer = 0 To nodes.Count - 1
                Dim n As RadTreeNode = nodes(i)
                Dim path As String = prefix & i
                ' ServerSideCallBack is marked for loading on demand in the same way as
                ' ServerSide. A WebService node with no children is drawn as a leaf here. In
                ' Telerik, ServerSideCallBack loads the children through a callback instead of a
                ' full postback, and WebService mode loads them from a web service.
                Dim onDemand As Boolean = n.Nodes.Count = 0 AndAlso (n.ExpandMode = TreeNodeExpandMode.ServerSide OrElse n.ExpandMode = TreeNodeExpandMode.ServerSideCallBack)
                Dim open As Boolean = n.Expanded AndAlso n.Nodes.Count > 0
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtLI")
                writer.AddAttribute("data-path", path)
                If onDemand Then writer.AddAttribute("data-load", "1")
                If n.PostBack Then writer.AddAttribute("data-pb", "1")
                If n.EnableContextMenu Then writer.AddAttribute("data-ctx", "1")
                writer.RenderBeginTag(HtmlTextWriterTag.Li)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtIn")
                writer.RenderBeginTag(HtmlTextWriterTag.Div)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, If(onDemand OrElse (n.Nodes.Count > 0 AndAlso Not open), "rtPlus", If(open, "rtMinus", "rtNone")))
                If onDemand OrElse n.Nodes.Count > 0 Then writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "return RadStub.treeToggle(this);")
                writer.RenderBeginTag(HtmlTextWriterTag.Span)
                writer.RenderEndTag()
                If CheckBoxes AndAlso n.Checkable Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox")
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID & "$c")
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, path)
                    If n.Checked Then writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()
                End If
                If n.ImageUrl <> "" Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveClientUrl(n.ImageUrl))
                    writer.AddAttribute(HtmlTextWriterAttribute.Alt, "")
                    writer.RenderBeginTag(HtmlTextWriterTag.Img)
                    writer.RenderEndTag()
                End If
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
                writer.AddAttribute(HtmlTextWriterAttribute.Class, If(n.Selected, "rtText rtSelected", "rtText"))
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "return RadStub.treeClick(this);")
                writer.AddAttribute("oncontextmenu", "return RadStub.treeContext(this,event);")
                writer.RenderBeginTag(HtmlTextWriterTag.A)
                writer.WriteEncodedText(n.Text)
                writer.RenderEndTag()
                writer.RenderEndTag()
                RenderNodes(writer, n.Nodes, path & ":", open)
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub

#End Region

    End Class

End Namespace
