' Stand-ins for the commercial Telerik.Web.UI controls: only what the page and its markup use.
Namespace Telerik.Web.UI
    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    ' A bound list that also takes typed text: a text box with the items' texts as suggestions.
    <ValidationProperty("Text")>
    Public Class RadComboBox
        Inherits ListControl
        Implements IPostBackDataHandler

        Public Overrides Property Text As String = ""

        Public Function LoadPostData(key As String, values As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Text = values(key)
            SelectedIndex = Items.IndexOf(Items.FindByText(Text))
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Protected Overrides Sub Render(w As HtmlTextWriter)
            w.Write("<input name=""{0}"" value=""{1}"" id=""{2}"" list=""{2}_list"" /><datalist id=""{2}_list"">", UniqueID, HttpUtility.HtmlAttributeEncode(Text), ClientID)
            For Each item As ListItem In Items
                w.Write("<option value=""{0}"" />", HttpUtility.HtmlAttributeEncode(item.Text))
            Next
            w.Write("</datalist>")
        End Sub
    End Class

    ' A rich-text editor: an editable textarea whose HTML is posted URI-encoded, so request validation passes.
    Public Class RadEditor
        Inherits Control
        Implements IPostBackDataHandler

        Public Property Content As String = ""

        Public Function LoadPostData(key As String, values As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Content = Uri.UnescapeDataString(values(key))
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Protected Overrides Sub Render(w As HtmlTextWriter)
            w.Write("<textarea rows=""15"" cols=""80"" oninput=""document.getElementById('{0}').value=encodeURIComponent(this.value)"">{1}</textarea><input type=""hidden"" name=""{2}"" value=""{3}"" id=""{0}"" />", ClientID, HttpUtility.HtmlEncode(Content), UniqueID, Uri.EscapeDataString(Content))
        End Sub
    End Class
End Namespace
