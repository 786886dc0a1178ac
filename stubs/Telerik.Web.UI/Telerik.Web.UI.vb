' Stand-in for Telerik.Web.UI (Telerik UI for ASP.NET AJAX), the commercial control library the
' pages use. Each Rad* control here derives from the nearest System.Web.UI control, adds only the
' members the portal calls, renders plain HTML and raises its server events from ordinary postbacks
' (__doPostBack). The little script that some controls need in the browser is in StubScript.vb.
' This file: the simple input, button, layout, window and ajax controls.
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Telerik.Web.UI

    ''' <summary>A label (renders a span, or a label when AssociatedControlID is set).</summary>
    Public Class RadLabel
        Inherits Label
    End Class

    ''' <summary>A text box.</summary>
    Public Class RadTextBox
        Inherits TextBox
    End Class

    ''' <summary>A text box for numbers; Value is Nothing while the box is empty or holds no number.</summary>
    Public Class RadNumericTextBox
        Inherits TextBox

        Public Property Value As Double?
            Get
                Dim d As Double
                If Double.TryParse(Text, NumberStyles.Float, CultureInfo.InvariantCulture, d) OrElse
                   Double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then Return d
                Return Nothing
            End Get
            Set(value As Double?)
                Text = If(value.HasValue, value.Value.ToString(CultureInfo.InvariantCulture), "")
            End Set
        End Property
    End Class

    ''' <summary>A check box whose Checked is a Boolean? as in the library (Nothing counts as unchecked).</summary>
    Public Class RadCheckBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Event CheckedChanged As EventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Span)
        End Sub

        Public Property Checked As Boolean?
            Get
                Return CType(If(ViewState("Checked"), False), Boolean)
            End Get
            Set(value As Boolean?)
                ViewState("Checked") = value.GetValueOrDefault()
            End Set
        End Property

        Public Property Text As String
            Get
                Return CStr(If(ViewState("Text"), ""))
            End Get
            Set(value As String)
                ViewState("Text") = value
            End Set
        End Property

        Protected Overridable ReadOnly Property InputType As String
            Get
                Return "checkbox"
            End Get
        End Property

        ''' <summary>The form field name the input posts under.</summary>
        Protected Overridable ReadOnly Property InputName As String
            Get
                Return UniqueID
            End Get
        End Property

        Protected Overridable ReadOnly Property InputValue As String
            Get
                Return "on"
            End Get
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            ' An unchecked box posts nothing, so ask for LoadPostData on every postback.
            If Page IsNot Nothing AndAlso IsEnabled Then Page.RegisterRequiresPostBack(Me)
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim inputId As String = ClientID & "_input"
            writer.AddAttribute(HtmlTextWriterAttribute.Type, InputType)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, inputId)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, InputName)
            writer.AddAttribute(HtmlTextWriterAttribute.Value, InputValue)
            If Checked.GetValueOrDefault() Then writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
            If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
            If Text <> "" Then
                writer.AddAttribute(HtmlTextWriterAttribute.For, inputId)
                writer.RenderBeginTag(HtmlTextWriterTag.Label)
                writer.WriteEncodedText(Text)
                writer.RenderEndTag()
            End If
        End Sub

        Protected Overridable Function IsCheckedIn(postCollection As Specialized.NameValueCollection) As Boolean
            Return postCollection(UniqueID) IsNot Nothing
        End Function

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim now As Boolean = IsCheckedIn(postCollection)
            Dim changed As Boolean = now <> Checked.GetValueOrDefault()
            Checked = now
            Return changed
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A radio button; the buttons with the same GroupName in one naming container exclude each other.</summary>
    Public Class RadRadioButton
        Inherits RadCheckBox

        Public Property GroupName As String
            Get
                Return CStr(If(ViewState("GroupName"), ""))
            End Get
            Set(value As String)
                ViewState("GroupName") = value
            End Set
        End Property

        Protected Overrides ReadOnly Property InputType As String
            Get
                Return "radio"
            End Get
        End Property

        Protected Overrides ReadOnly Property InputName As String
            Get
                Return GroupKey(Me, GroupName)
            End Get
        End Property

        Protected Overrides ReadOnly Property InputValue As String
            Get
                Return UniqueID
            End Get
        End Property

        Protected Overrides Function IsCheckedIn(postCollection As Specialized.NameValueCollection) As Boolean
            Return postCollection(InputName) = UniqueID
        End Function

        ''' <summary>The form field name of a radio group: the group name inside the control's naming container.</summary>
        Friend Shared Function GroupKey(c As Control, group As String) As String
            If String.IsNullOrEmpty(group) Then Return c.UniqueID
            Dim i As Integer = c.UniqueID.LastIndexOf("$"c)
            Return If(i < 0, group, c.UniqueID.Substring(0, i + 1) & group)
        End Function
    End Class

    Public Enum RadButtonType
        StandardButton
        LinkButton
        ToggleButton
        SkinnedButton
        NativeButton
    End Enum

    Public Enum ButtonToggleType
        None
        CheckBox
        Radio
        CustomToggle
    End Enum

    ''' <summary>
    ''' A button. As a toggle button (ButtonType ToggleButton, ToggleType CheckBox or Radio, radios grouped by
    ''' GroupName) it renders a check box or radio button and keeps Checked from the posted form.
    ''' </summary>
    Public Class RadButton
        Inherits Button
        Implements IPostBackDataHandler

        Public Property ButtonType As RadButtonType
            Get
                Return CType(If(ViewState("ButtonType"), RadButtonType.StandardButton), RadButtonType)
            End Get
            Set(value As RadButtonType)
                ViewState("ButtonType") = value
            End Set
        End Property

        Public Property ToggleType As ButtonToggleType
            Get
                Return CType(If(ViewState("ToggleType"), ButtonToggleType.None), ButtonToggleType)
            End Get
            Set(value As ButtonToggleType)
                ViewState("ToggleType") = value
            End Set
        End Property

        Public Property GroupName As String
            Get
                Return CStr(If(ViewState("GroupName"), ""))
            End Get
            Set(value As String)
                ViewState("GroupName") = value
            End Set
        End Property

        Public Property Checked As Boolean
            Get
                Return CType(If(ViewState("Checked"), False), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("Checked") = value
            End Set
        End Property

        Public Property AutoPostBack As Boolean
            Get
                Return CType(If(ViewState("AutoPostBack"), True), Boolean)
            End Get
            Set(value As Boolean)
                ViewState("AutoPostBack") = value
            End Set
        End Property

        Private ReadOnly Property IsToggle As Boolean
            Get
                Return ButtonType = RadButtonType.ToggleButton OrElse ToggleType = ButtonToggleType.CheckBox OrElse ToggleType = ButtonToggleType.Radio
            End Get
        End Property

        Private ReadOnly Property IsRadio As Boolean
            Get
                Return ToggleType = ButtonToggleType.Radio
            End Get
        End Property

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If IsToggle AndAlso Page IsNot Nothing AndAlso IsEnabled Then Page.RegisterRequiresPostBack(Me)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
            If Not IsToggle Then
                MyBase.Render(writer)
                Return
            End If
            Dim inputId As String = ClientID
            If CssClass <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Class, CssClass)
            writer.RenderBeginTag(HtmlTextWriterTag.Span)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, If(IsRadio, "radio", "checkbox"))
            writer.AddAttribute(HtmlTextWriterAttribute.Id, inputId)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, If(IsRadio, RadRadioButton.GroupKey(Me, GroupName), UniqueID))
            writer.AddAttribute(HtmlTextWriterAttribute.Value, If(IsRadio, UniqueID, "on"))
            If Checked Then writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
            If Not IsEnabled Then writer.AddAttribute(HtmlTextWriterAttribute.Disabled, "disabled")
            If AutoPostBack AndAlso Page IsNot Nothing Then
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "setTimeout(function(){" & Page.ClientScript.GetPostBackEventReference(Me, "") & "},0)")
            End If
            writer.RenderBeginTag(HtmlTextWriterTag.Input)
            writer.RenderEndTag()
            writer.AddAttribute(HtmlTextWriterAttribute.For, inputId)
            writer.RenderBeginTag(HtmlTextWriterTag.Label)
            writer.WriteEncodedText(Text)
            writer.RenderEndTag()
            writer.RenderEndTag()
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            If Not IsToggle Then
                ' A submitted standard button: raise Click as a plain Button does.
                If Page IsNot Nothing AndAlso postCollection(UniqueID) IsNot Nothing Then Page.RegisterRequiresRaiseEvent(Me)
                Return False
            End If
            Dim now As Boolean
            If IsRadio Then
                now = postCollection(RadRadioButton.GroupKey(Me, GroupName)) = UniqueID
            Else
                now = postCollection(UniqueID) IsNot Nothing
            End If
            Checked = now
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

    ''' <summary>A date input; SelectedDate is Nothing while it is empty.</summary>
    Public Class RadDatePicker
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Input)
        End Sub

        Public Property SelectedDate As Date?
            Get
                Return CType(ViewState("SelectedDate"), Date?)
            End Get
            Set(value As Date?)
                ViewState("SelectedDate") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute(HtmlTextWriterAttribute.Type, "date")
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If SelectedDate.HasValue Then writer.AddAttribute(HtmlTextWriterAttribute.Value, SelectedDate.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim d As Date
            If Date.TryParseExact(postCollection(postDataKey), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                SelectedDate = d
            Else
                SelectedDate = Nothing
            End If
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

    ''' <summary>A data-bound list with templates.</summary>
    Public Class RadListView
        Inherits ListView
    End Class

    ''' <summary>A panel whose content the library updated by ajax; here a plain panel (its postbacks are full ones).</summary>
    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    ''' <summary>The "loading" overlay of ajax requests; rendered hidden, as postbacks here are full ones.</summary>
    Public Class RadAjaxLoadingPanel
        Inherits Panel

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
        End Sub
    End Class

    ''' <summary>Holds script blocks of the page.</summary>
    Public Class RadScriptBlock
        Inherits PlaceHolder
    End Class

    ''' <summary>Holds code blocks of the page.</summary>
    Public Class RadCodeBlock
        Inherits PlaceHolder
    End Class

    Public Class AjaxRequestEventArgs
        Inherits EventArgs

        Public Sub New(argument As String)
            Me.Argument = argument
        End Sub

        Public ReadOnly Property Argument As String
    End Class

    ''' <summary>
    ''' The page's ajax manager. In the browser $find(clientId).ajaxRequest(argument) posts the page back with that
    ''' argument and the server raises AjaxRequest; Redirect and Alert answer with a script.
    ''' </summary>
    Public Class RadAjaxManager
        Inherits Control
        Implements IPostBackEventHandler

        Public Event AjaxRequest As EventHandler(Of AjaxRequestEventArgs)

        ''' <summary>Sends the browser to url once the answer is loaded.</summary>
        Public Sub Redirect(url As String)
            StubScript.Startup(Page, Me, "redirect", "window.location.href=" & StubScript.Js(ResolveClientUrl(url)) & ";")
        End Sub

        ''' <summary>Shows text in an alert box once the answer is loaded.</summary>
        Public Sub Alert(text As String)
            StubScript.Startup(Page, Me, "alert", "alert(" & StubScript.Js(text) & ");")
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Startup(Page, Me, "", "RadStub.ajax(" & StubScript.Js(ClientID) & "," & StubScript.Js(UniqueID) & ");")
        End Sub

        Public Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent AjaxRequest(Me, New AjaxRequestEventArgs(eventArgument))
        End Sub
    End Class

    ''' <summary>Shows the alert dialogs of the page.</summary>
    Public Class RadWindowManager
        Inherits WebControl

        ''' <summary>Shows an alert dialog (text is HTML) once the page is loaded; callBackFn names a script function called on close.</summary>
        Public Sub RadAlert(text As String, width As Integer?, height As Integer?, title As String, callBackFn As String, imgUrl As String)
            Dim img As String = If(String.IsNullOrEmpty(imgUrl), "", ResolveClientUrl(imgUrl))
            StubScript.Startup(Page, Me, "alert" & Guid.NewGuid().ToString("N"),
                "RadStub.alert(" & StubScript.Js(text) & "," & If(width, 0) & "," & If(height, 0) & "," & StubScript.Js(title) & "," &
                StubScript.Js(callBackFn) & "," & StubScript.Js(img) & ");")
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Register(Page)
        End Sub

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>A dialog window holding its child controls, hidden until $find(clientId).show().</summary>
    Public Class RadWindow
        Inherits Panel

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            StubScript.Startup(Page, Me, "", "RadStub.win(" & StubScript.Js(ClientID) & ");")
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            ' The control's own class goes in front of CssClass for this rendering only.
            Dim own As String = CssClass
            CssClass = Trim("RadWindow " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "none")
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rwTitleBar")
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rwClose")
            writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "$find(" & StubScript.Js(ClientID) & ").close();return false;")
            writer.RenderBeginTag(HtmlTextWriterTag.A)
            writer.Write("&times;")
            writer.RenderEndTag()
            writer.RenderEndTag()
            writer.AddAttribute(HtmlTextWriterAttribute.Class, "rwContent")
            writer.RenderBeginTag(HtmlTextWriterTag.Div)
            MyBase.RenderContents(writer)
            writer.RenderEndTag()
        End Sub
    End Class

    ''' <summary>Lays out its panes side by side (Orientation Vertical, the default) or one above the other.</summary>
    <ParseChildren(False), PersistChildren(True)>
    Public Class RadSplitter
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property Orientation As Orientation
            Get
                Return CType(If(ViewState("Orientation"), Orientation.Vertical), Orientation)
            End Get
            Set(value As Orientation)
                ViewState("Orientation") = value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Display, "flex")
            writer.AddStyleAttribute("flex-direction", If(Orientation = Orientation.Vertical, "row", "column"))
        End Sub
    End Class

    ''' <summary>A pane of a RadSplitter.</summary>
    Public Class RadPane
        Inherits Panel

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddStyleAttribute(HtmlTextWriterStyle.Overflow, "auto")
            If Width.IsEmpty AndAlso Height.IsEmpty Then writer.AddStyleAttribute("flex", "1 1 auto")
        End Sub
    End Class

    ''' <summary>The bar between two panes of a RadSplitter.</summary>
    Public Class RadSplitBar
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            ' The control's own class goes in front of CssClass for this rendering only.
            Dim own As String = CssClass
            CssClass = Trim("rspResizeBar " & own)
            MyBase.AddAttributesToRender(writer)
            CssClass = own
            writer.AddStyleAttribute("flex", "0 0 4px")
        End Sub
    End Class

    ''' <summary>The page's layout container.</summary>
    Public Class RadPageLayout
        Inherits Panel
    End Class

End Namespace
