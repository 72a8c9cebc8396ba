' Stand-in for the paid Syncfusion menu control, which cannot be had here: the members the site calls,
' markup parsing of <Items>, rendering as nested lists of links, and the items kept in view state.
Namespace Syncfusion.Web.UI.WebControls.Tools

    <ParseChildren(True)>
    Public Class Menu
        Inherits Control

        Public ReadOnly Property Items As New List(Of MenuItem)

        ''' <summary>
        ''' Renders only bare nested ul/li links with no wrapper element, id, styles or script, far
        ''' less markup than the real Syncfusion control emits.
        ''' </summary>
        Protected Overrides Sub Render(writer As HtmlTextWriter)
            RenderItems(writer, Items)
        End Sub

        Private Sub RenderItems(writer As HtmlTextWriter, list As List(Of MenuItem))
            If list.Count = 0 Then Return
            writer.Write("<ul>")
            For Each item As MenuItem In list
                writer.Write("<li><a href=""{0}"" title=""{1}"">{2}</a>", If(item.NavigateUrl = "", "", HttpUtility.HtmlAttributeEncode(ResolveUrl(item.NavigateUrl))),
                             HttpUtility.HtmlAttributeEncode(item.ToolTip), HttpUtility.HtmlEncode(item.Text))
                RenderItems(writer, item.Items)
                writer.Write("</li>")
            Next
            writer.Write("</ul>")
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Return SaveItems(Items)
        End Function

        Protected Overrides Sub LoadViewState(state As Object)
            LoadItems(Items, state)
        End Sub

        Private Shared Function SaveItems(list As List(Of MenuItem)) As Object
            Return list.Select(Function(item) CObj(New Object() {item.Text, item.ToolTip, item.NavigateUrl, SaveItems(item.Items)})).ToArray()
        End Function

        Private Shared Sub LoadItems(list As List(Of MenuItem), state As Object())
            list.Clear()
            For Each saved As Object() In state
                Dim item As New MenuItem With {.Text = saved(0), .ToolTip = saved(1), .NavigateUrl = saved(2)}
                LoadItems(item.Items, saved(3))
                list.Add(item)
            Next
        End Sub
    End Class

    Public Class MenuItem
        Public Property Text As String = ""
        Public Property ToolTip As String = ""
        Public Property NavigateUrl As String = ""
        Public ReadOnly Property SubMenu As New MenuControl.MenuNodeContainerBase

        Public ReadOnly Property Items As List(Of MenuItem)
            Get
                Return SubMenu.Items
            End Get
        End Property

        Public Sub SetNavigateUrl(url As String)
            NavigateUrl = url
        End Sub
    End Class

    Namespace MenuControl
        Public Class MenuNodeContainerBase
            Friend ReadOnly Items As New List(Of MenuItem)

            Public Sub Clear()
                Items.Clear()
            End Sub

            Public Sub AddItem(item As MenuItem)
                Items.Add(item)
            End Sub
        End Class
    End Namespace
End Namespace
