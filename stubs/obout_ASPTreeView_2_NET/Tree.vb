' Stand-in for the third-party tree view control obout_ASPTreeView_2_NET.Tree: renders nested
' nodes as HTML; its client script (ob_tree.js, style Res/ob_tree.css) expands and collapses them
' and loads a node's children from its sub-tree page.
Imports System.Text

Namespace obout_ASPTreeView_2_NET

    ''' <summary>
    ''' Builds a node tree in memory and renders it as nested div markup. Add hangs each node under
    ''' the node last registered with the parent id, or under the root when that id is unknown. HTML
    ''' walks the root's children recursively and emits the stylesheet, script and wrapper div only
    ''' when SubTree is False.
    ''' </summary>
    Public Class Tree
        ''' <summary>Folder (relative to the page) of ob_tree.js.</summary>
        Public FolderScript As String = "."
        ''' <summary>Folder (relative to the page) of ob_tree.css.</summary>
        Public FolderStyle As String = "."
        ''' <summary>Prefix of the icon paths given to Add.</summary>
        Public FolderIcons As String = "."
        Public ShowIcons As Boolean = True
        ''' <summary>True renders only the nodes under "root", as a fragment for an expanded node.</summary>
        Public SubTree As Boolean = False

        Private Class Node
            Public ID, Html, Icon, SubTreePage As String
            Public Expanded As Boolean
            Public Children As New List(Of Node)
        End Class

        Private ReadOnly m_root As New Node With {.ID = "root"}
        Private ReadOnly m_nodes As New Dictionary(Of String, Node)

        Public Sub Add(ByVal parent As String, ByVal id As String, ByVal html As String, ByVal expanded As Boolean, ByVal icon As String)
            Add(parent, id, html, expanded, icon, Nothing)
        End Sub

        Public Sub Add(ByVal parent As String, ByVal id As String, ByVal html As String, ByVal expanded As Boolean, ByVal icon As String, ByVal subTreePage As String)
            Dim oNode As New Node With {.ID = id, .Html = html, .Expanded = expanded, .Icon = icon, .SubTreePage = subTreePage}
            Dim oParent As Node = Nothing
            If Not m_nodes.TryGetValue(parent, oParent) Then oParent = m_root
            oParent.Children.Add(oNode)
            m_nodes(id) = oNode
        End Sub

        Public Function HTML() As String
            Dim sb As New StringBuilder
            If Not SubTree Then
                sb.Append("<link rel=""stylesheet"" type=""text/css"" href=""" & FolderStyle & "/ob_tree.css"">")
                sb.Append("<script type=""text/javascript"" src=""" & FolderScript & "/ob_tree.js""></script>")
                sb.Append("<div class=""ob_tree"">")
            End If
            For Each oNode As Node In m_root.Children
                Render(oNode, sb)
            Next
            If Not SubTree Then sb.Append("</div>")
            Return sb.ToString()
        End Function

        Private Sub Render(ByVal oNode As Node, ByVal sb As StringBuilder)
            Dim bExpandable As Boolean = oNode.Children.Count > 0 Or oNode.SubTreePage IsNot Nothing
            Dim bOpen As Boolean = oNode.Expanded And oNode.Children.Count > 0
            Dim szId As String = Attr(oNode.ID)
            sb.Append("<div class=""ob_n"" id=""ob_" & szId & """>")
            If bExpandable Then
                sb.Append("<a class=""ob_x"" href=""#"" onclick=""ob_t_toggle(this, '" & szId & "', '" & Attr(oNode.SubTreePage) & "'); return false;"">" & If(bOpen, "-", "+") & "</a>")
            Else
                sb.Append("<span class=""ob_x""></span>")
            End If
            If ShowIcons And Not String.IsNullOrEmpty(oNode.Icon) Then
                sb.Append("<img class=""ob_i"" src=""" & Attr(FolderIcons & "/" & oNode.Icon) & """ alt="""">")
            End If
            sb.Append("<span class=""ob_h"">" & oNode.Html & "</span>")
            sb.Append("<div class=""ob_c"" id=""ob_" & szId & "_c""" & If(bOpen, "", " style=""display:none""") & ">")
            For Each oChild As Node In oNode.Children
                Render(oChild, sb)
            Next
            sb.Append("</div></div>")
        End Sub

        Private Shared Function Attr(ByVal sz As String) As String
            If sz Is Nothing Then Return ""
            Return sz.Replace("&", "&amp;").Replace("""", "&quot;").Replace("'", "&#39;").Replace("<", "&lt;")
        End Function
    End Class

End Namespace
