' Stand-in for Telerik.Web.UI: the item controls (combo box, menu and context menu, toolbar,
' navigation) and the skin manager with its skin chooser.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

#Region "RadComboBox"

    Public Class RadComboBoxItem
        Public Sub New()
        End Sub

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub

        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property Selected As Boolean

        Friend Property Owner As RadComboBoxItemCollection

        ''' <summary>Takes the item out of its combo box.</summary>
        Public Sub Remove()
            If Owner IsNot Nothing Then Owner.Remove(Me)
        End Sub
    End Class

    Public Class RadComboBoxItemCollection
        Inherits Collection(Of RadComboBoxItem)

        Protected Overrides Sub InsertItem(index As Integer, item As RadComboBoxItem)
            item.Owner = Me
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Owner = Nothing
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each i As RadComboBoxItem In Me
                i.Owner = Nothing
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs

        Public Sub New(text As String, oldText As String, value As String, oldValue As String)
            Me.Text = text
            Me.OldText = oldText
            Me.Value = value
            Me.OldValue = oldValue
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property OldText As String
        Public ReadOnly Property Value As String
        Public ReadOnly Property OldValue As String
    End Class

    Public Delegate Sub RadComboBoxSelectedIndexChangedEventHandler(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

    ''' <summary>
    ''' A drop-down list (a select element; with AllowCustomText a text input offering the items). Its items are
    ''' kept in view state.
    ''' </summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Private ReadOnly _items As New RadComboBoxItemCollection
        Private _oldText, _oldValue As String

        Public Event SelectedIndexChanged As RadComboBoxSelectedIndexChangedEventHandler

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Items As RadComboBoxItemCollection
            Get
                Return _items
            End Get
        End Property

        Public Property AutoPostBack As Boolean
            Get
                Return CType(If(ViewState("AutoPostBack"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("AutoPostBack") = value
            End Set
        End Property

        Public Property AllowCustomText As Boolean
            Get
                Return CType(If(ViewState("AllowCustomText"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("AllowCustomText") = value
            End Set
        End Property

        Private ReadOnly Property SelectedItem As RadComboBoxItem
            Get
                Return _items.FirstOrDefault(Function(i) i.Selected)
            End Get
        End Property

        Private Property SelectedIndex As Integer
            Get
                Dim s As RadComboBoxItem = SelectedItem
                Return If(s Is Nothing, -1, _items.IndexOf(s))
            End Get
            Set(value As Integer)
                For i As Integer = 0 To _items.Count - 1
                    _items(i).Selected = (i = value)
                Next
            End Set
        End Property

        Public Property SelectedValue As String
            Get
                Dim s As RadComboBoxItem = SelectedItem
                Return If(s Is Nothing, "", s.Value)
            End Get
            Set(value As String)
                SelectedIndex = IndexOfValue(value)
            End Set
        End Property

        ''' <summary>The typed text when AllowCustomText, else the selected item's text.</summary>
        Public Property Text As String
            Get
                If AllowCustomText Then Return CStr(If(ViewState("Text"), ""))
                Dim s As RadComboBoxItem = SelectedItem
                Return If(s Is Nothing, "", s.Text)
            End Get
            Set(value As String)
                If AllowCustomText Then ViewState("Text") = value
                Dim i As RadComboBoxItem = _items.FirstOrDefault(Function(x) x.Text = value)
                If i IsNot Nothing OrElse Not AllowCustomText Then SelectedIndex = If(i Is Nothing, -1, _items.IndexOf(i))
            End Set
        End Property

        Private Function IndexOfValue(value As String) As Integer
            For i As Integer = 0 To _items.Count - 1
                If _items(i).Value = value Then Return i
            Next
            Return -1
        End Function

        Protected Overrides Function SaveViewState() As Object
            Dim list As New List(Of Object)
            For Each i As RadComboBoxItem In _items
                list.Add(New Object() {i.Text, i.Value, i.Selected})
            Next
            Return New Pair(MyBase.SaveViewState(), list.ToArray())
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim p As Pair = TryCast(savedState, Pair)
            If p Is Nothing Then
                MyBase.LoadViewState(savedState)
                Return
            End If
            MyBase.LoadViewState(p.First)
            _items.Clear()
            For Each o As Object() In CType(p.Second, Object())
                _items.Add(New RadComboBoxItem(CStr(o(0)), CStr(o(1))) With {.Selected = CBool(o(2))})
            Next
        End Sub

        ''' <summary>
        ''' This stub renders a native select element, or with AllowCustomText a span holding a text
        ''' input and a datalist, with no client-side object; the library's RadComboBox renders its
        ''' own input-and-dropdown markup and creates a client object that script can reach.
        ''' </summary>
        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return If(AllowCustomText, HtmlTextWriterTag.Span, HtmlTextWriterTag.Select)
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If AllowCustomText Then Return
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If AutoPostBack AndAlso Page IsNot Nothing Then writer.AddAttribute("onchange", Page.ClientScript.GetPostBackEventReference(Me, ""))
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            If AllowCustomText Then
                writer.AddAttribute(HtmlTextWriterAttribute.Type, "text")
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                writer.AddAttribute(HtmlTextWriterAttribute.Value, Text)
                writer.AddAttribute("list", ClientID & "_list")
                If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
                If AutoPostBack AndAlso Page IsNot Nothing Then writer.AddAttribute("onchange", Page.ClientScript.GetPostBackEventReference(Me, ""))
                writer.RenderBeginTag(HtmlTextWriterTag.Input)
                writer.RenderEndTag()
                writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_list")
                writer.RenderBeginTag("datalist")
            End If
            Dim selected As RadComboBoxItem = SelectedItem
            For Each i As RadComboBoxItem In _items
                writer.AddAttribute(HtmlTextWriterAttribute.Value, If(AllowCustomText, i.Text, i.Value))
                If i Is selected AndAlso Not AllowCustomText Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                writer.RenderBeginTag(HtmlTextWriterTag.Option)
                writer.WriteEncodedText(i.Text)
                writer.RenderEndTag()
            Next
            If AllowCustomText Then writer.RenderEndTag()
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing Then Return False
            _oldText = Text
            _oldValue = SelectedValue
            ' With AllowCustomText, any change to the typed text counts as a change and raises
            ' SelectedIndexChanged. The library raises a separate TextChanged event for typed
            ' text, and this stub has no such event.
            If AllowCustomText Then
                Text = posted
                Return posted <> _oldText
            End If
            Dim index As Integer = IndexOfValue(posted)
            If index < 0 OrElse index = SelectedIndex Then Return False
            SelectedIndex = index
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs(Text, _oldText, SelectedValue, _oldValue))
        End Sub
    End Class

#End Region

#Region "RadMenu, RadContextMenu"

    Public Class RadMenuItem
        Private ReadOnly _items As New RadMenuItemCollection

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            Me.Text = text
        End Sub

        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property NavigateUrl As String = ""
        ''' <summary>Whether the item's image comes from a sprite (a CSS class of the item).</summary>
        Public Property EnableImageSprite As Boolean

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Items As RadMenuItemCollection
            Get
                Return _items
            End Get
        End Property
    End Class

    Public Class RadMenuItemCollection
        Inherits List(Of RadMenuItem)
    End Class

    Public Class RadMenuEventArgs
        Inherits EventArgs

        Public Sub New(item As RadMenuItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As RadMenuItem
    End Class

    Public Delegate Sub RadMenuEventHandler(sender As Object, e As RadMenuEventArgs)

    ''' <summary>
    ''' A menu of links: an item with a NavigateUrl goes there, any other posts back and raises ItemClick.
    ''' </summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadMenu
        Inherits WebControl
        Implements IPostBackEventHandler

        Private ReadOnly _items As New RadMenuItemCollection

        Public Event ItemClick As RadMenuEventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Items As RadMenuItemCollection
            Get
                Return _items
            End Get
        End Property

        ''' <summary>The first item, at any depth, with that value.</summary>
        Public Function FindItemByValue(value As String) As RadMenuItem
            Return Find(_items, Function(i) i.Value = value)
        End Function

        Private Shared Function Find(items As RadMenuItemCollection, match As Func(Of RadMenuItem, Boolean)) As RadMenuItem
            For Each i As RadMenuItem In items
                If match(i) Then Return i
                Dim inner As RadMenuItem = Find(i.Items, match)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        ''' <summary>The item at an index path such as "0:2".</summary>
        Friend Function ItemAt(path As String) As RadMenuItem
            Dim items As RadMenuItemCollection = _items
            Dim item As RadMenuItem = Nothing
            For Each part As String In path.Split(":"c)
                Dim i As Integer
                If Not Integer.TryParse(part, i) OrElse i < 0 OrElse i >= items.Count Then Return Nothing
                item = items(i)
                items = item.Items
            Next
            Return item
        End Function

        Protected Overridable ReadOnly Property MenuCssClass As String
            Get
                Return "RadMenu"
            End Get
        End Property

        ''' <summary>The click script of an item that has no NavigateUrl.</summary>
        Protected Overridable Function ItemClickScript(path As String) As String
            Return Page.ClientScript.GetPostBackEventReference(Me, path) & ";return false;"
        End Function

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Register(Page)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim own As String = CssClass
            CssClass = Trim(MenuCssClass & " " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            RenderItems(writer, _items, "")
        End Sub

        Private Sub RenderItems(writer As HtmlTextWriter, items As RadMenuItemCollection, prefix As String)
            If items.Count = 0 Then Return
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rmGroup")
            writer.RenderBeginTag(HtmlTextWriterTag.Ul)
            For i As Integer = 0 To items.Count - 1
                Dim item As RadMenuItem = items(i)
                Dim path As String = prefix & i
                writer.AddAttribute(HtmlTextWriterAttribute.Class, If(item.EnableImageSprite, "rmItem rmSprite", "rmItem"))
                writer.RenderBeginTag(HtmlTextWriterTag.Li)
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rmLink")
                If item.NavigateUrl <> "" Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveClientUrl(item.NavigateUrl))
                Else
                    writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
                    writer.AddAttribute(HtmlTextWriterAttribute.Onclick, ItemClickScript(path))
                End If
                writer.RenderBeginTag(HtmlTextWriterTag.A)
                writer.WriteEncodedText(item.Text)
                writer.RenderEndTag()
                RenderItems(writer, item.Items, path & ":")
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim item As RadMenuItem = ItemAt(If(eventArgument, ""))
            If item IsNot Nothing Then RaiseEvent ItemClick(Me, New RadMenuEventArgs(item))
        End Sub
    End Class

    ''' <summary>A menu shown at the mouse by $find(clientId).show(domEvent), hidden on the next click.</summary>
    Public Class RadContextMenu
        Inherits RadMenu

        Protected Overrides ReadOnly Property MenuCssClass As String
            Get
                Return "RadMenu RadContextMenu"
            End Get
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Startup(Page, Me, "", "RadStub.menu(" & StubScript.Js(ClientID) & ");")
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
            writer.AddStyleAttribute(HtmlTextWriterStyle.Position, "fixed")
            writer.AddStyleAttribute(HtmlTextWriterStyle.ZIndex, "2000")
        End Sub
    End Class

#End Region

#Region "RadToolBar"

    ''' <summary>An item of a RadToolBar; with an ItemTemplate it shows the template's controls.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadToolBarItem
        Inherits Control
        Implements INamingContainer

        ''' <summary>Kept in view state, as the library does: a text set by the page stays over postbacks.</summary>
        Public Property Text As String
            Get
                Return CStr(If(ViewState("Text"), ""))
            End Get
            Set(value As String)
                ViewState("Text") = value
            End Set
        End Property

        <PersistenceMode(PersistenceMode.InnerProperty), TemplateContainer(GetType(RadToolBarItem)), Browsable(False)>
        Public Property ItemTemplate As ITemplate
    End Class

    ''' <summary>A toolbar button: a link when NavigateUrl is set, else it calls the toolbar's OnClientButtonClicked.</summary>
    Public Class RadToolBarButton
        Inherits RadToolBarItem

        Public Property CommandName As String = ""
        Public Property NavigateUrl As String = ""
        Public Property IsSeparator As Boolean
    End Class

    Public Class RadToolBarItemCollection
        Inherits List(Of RadToolBarItem)
    End Class

    ''' <summary>A toolbar. Its buttons work in the browser (OnClientButtonClicked names the script function).</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadToolBar
        Inherits WebControl

        Private ReadOnly _items As New RadToolBarItemCollection

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Items As RadToolBarItemCollection
            Get
                Return _items
            End Get
        End Property

        Public Property OnClientButtonClicked As String = ""

        Public Function FindItemByText(text As String) As RadToolBarItem
            EnsureChildControls()
            Return _items.FirstOrDefault(Function(i) i.Text = text)
        End Function

        Public Function FindButtonByCommandName(commandName As String) As RadToolBarButton
            EnsureChildControls()
            Return _items.OfType(Of RadToolBarButton)().FirstOrDefault(Function(b) b.CommandName = commandName)
        End Function

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            EnsureChildControls()
        End Sub

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            For Each item As RadToolBarItem In _items
                Controls.Add(item)
                If item.ItemTemplate IsNot Nothing Then item.ItemTemplate.InstantiateIn(item)
            Next
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Register(Page)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            Dim own As String = CssClass
            CssClass = Trim("RadToolBar " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
            If OnClientButtonClicked <> "" Then writer.AddAttribute("data-onclick", OnClientButtonClicked)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtbUL")
            writer.RenderBeginTag(HtmlTextWriterTag.Ul)
            For Each item As RadToolBarItem In _items
                If Not item.Visible Then Continue For
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtbItem")
                writer.RenderBeginTag(HtmlTextWriterTag.Li)
                Dim button As RadToolBarButton = TryCast(item, RadToolBarButton)
                If item.ItemTemplate IsNot Nothing Then
                    item.RenderControl(writer)
                ElseIf button IsNot Nothing AndAlso button.IsSeparator Then
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtbSeparator")
                    writer.RenderBeginTag(HtmlTextWriterTag.Span)
                    writer.RenderEndTag()
                Else
                    If button IsNot Nothing AndAlso button.NavigateUrl <> "" Then
                        writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveClientUrl(button.NavigateUrl))
                    Else
                        ' Buttons without a NavigateUrl only run client script through
                        ' RadStub.tbClick and never post back, because this stub has no
                        ' server-side ButtonClick event. In the library, such a button posts back
                        ' by default and raises ButtonClick on the server.
                        writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
                        writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "return RadStub.tbClick(this,event);")
                    End If
                    If button IsNot Nothing AndAlso button.CommandName <> "" Then writer.AddAttribute("data-cmd", button.CommandName)
                    writer.AddAttribute(HtmlTextWriterAttribute.Class, "rtbWrap")
                    writer.RenderBeginTag(HtmlTextWriterTag.A)
                    writer.WriteEncodedText(item.Text)
                    writer.RenderEndTag()
                End If
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub
    End Class

#End Region

#Region "RadNavigation"

    ''' <summary>
    ''' The library's NavigationNode can hold child nodes, but a node here has only a text and a
    ''' link. RadNavigation therefore renders a single flat level of links.
    ''' </summary>
    Public Class NavigationNode
        Public Property Text As String = ""
        Public Property NavigateUrl As String = ""
    End Class

    Public Class NavigationNodeCollection
        Inherits List(Of NavigationNode)
    End Class

    ''' <summary>A navigation bar of links.</summary>
    <ParseChildren(True), PersistChildren(False)>
    Public Class RadNavigation
        Inherits WebControl

        Private ReadOnly _nodes As New NavigationNodeCollection

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        <PersistenceMode(PersistenceMode.InnerProperty), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)>
        Public ReadOnly Property Nodes As NavigationNodeCollection
            Get
                Return _nodes
            End Get
        End Property

        Public Function FindNodeByText(text As String) As NavigationNode
            Return _nodes.FirstOrDefault(Function(n) n.Text = text)
        End Function

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rnvRootGroup")
            writer.RenderBeginTag(HtmlTextWriterTag.Ul)
            For Each n As NavigationNode In _nodes
                writer.AddAttribute(HtmlTextWriterAttribute.Class, "rnvItem")
                writer.RenderBeginTag(HtmlTextWriterTag.Li)
                writer.AddAttribute(HtmlTextWriterAttribute.Href, If(n.NavigateUrl = "", "#", ResolveClientUrl(n.NavigateUrl)))
                writer.RenderBeginTag(HtmlTextWriterTag.A)
                writer.WriteEncodedText(n.Text)
                writer.RenderEndTag()
                writer.RenderEndTag()
            Next
            writer.RenderEndTag()
        End Sub
    End Class

#End Region

#Region "RadSkinManager"

    Public Enum RadSkinManagerPersistenceMode
        ViewState = 0
        Session = 1
    End Enum

    ''' <summary>
    ''' Keeps the chosen skin (in view state or the session) and, with ShowChooser, shows the skin chooser (a RadComboBox with
    ''' the ID "SkinChooser"). The skin is applied as the CSS class RadSkin_[name] of the page's form.
    ''' </summary>
    Public Class RadSkinManager
        Inherits Control
        Implements INamingContainer

        Private Shared ReadOnly SkinNames As String() = {"Black", "BlackMetroTouch", "Bootstrap", "Default", "Glow", "Material", "Metro",
            "MetroTouch", "Office2007", "Office2010Black", "Office2010Blue", "Office2010Silver", "Outlook", "Silk", "Simple", "Sunset",
            "Telerik", "Vista", "Web20", "WebBlue", "Windows7"}

        Private _chooser As RadComboBox

        Public Property ShowChooser As Boolean
        Public Property PersistenceMode As RadSkinManagerPersistenceMode = RadSkinManagerPersistenceMode.ViewState
        Public Property PersistenceKey As String = "Telerik.Skin"

        Public Property Skin As String
            Get
                Dim s As String = Nothing
                Select Case PersistenceMode
                    Case RadSkinManagerPersistenceMode.Session
                        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then s = CStr(HttpContext.Current.Session(PersistenceKey))
                End Select
                Return If(s, CStr(If(ViewState("Skin"), "Default")))
            End Get
            Set(value As String)
                ViewState("Skin") = value
                Select Case PersistenceMode
                    Case RadSkinManagerPersistenceMode.Session
                        If HttpContext.Current IsNot Nothing AndAlso HttpContext.Current.Session IsNot Nothing Then HttpContext.Current.Session(PersistenceKey) = value
                End Select
            End Set
        End Property

        ''' <summary>The skin chooser, or Nothing without ShowChooser.</summary>
        Public Function GetSkinChooser() As RadComboBox
            EnsureChildControls()
            Return _chooser
        End Function

        Protected Overrides Sub OnInit(e As EventArgs)
            MyBase.OnInit(e)
            EnsureChildControls()
        End Sub

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            _chooser = Nothing
            If Not ShowChooser Then Return
            _chooser = New RadComboBox With {.ID = "SkinChooser", .AutoPostBack = True}
            For Each name As String In SkinNames
                _chooser.Items.Add(New RadComboBoxItem(name, name))
            Next
            AddHandler _chooser.SelectedIndexChanged, Sub(s, a) Skin = a.Value
            Controls.Add(_chooser)
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If _chooser IsNot Nothing AndAlso Not _chooser.Items.Any(Function(i) i.Selected) Then _chooser.SelectedValue = Skin
            ' This stub applies the skin only as a CSS class on the page's form. The library's
            ' RadSkinManager instead applies the chosen skin to the Telerik controls on the page.
            If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Attributes("class") = "RadSkin_" & Skin
        End Sub
    End Class

#End Region

End Namespace
