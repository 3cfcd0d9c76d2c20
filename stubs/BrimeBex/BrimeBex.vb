' Stand-in for the maker's two other libraries, BrimeBex.Toolbox and BrimeBex.AutoCAD_SheetSet:
' only the members this plug-in calls. Their licence activations activate nothing.

Namespace BrimeBex.Toolbox
    Public Module Commons1
        Public Sub Activate(ByVal pass As String)
        End Sub
    End Module
End Namespace

Namespace BrimeBex.AutoCAD_SheetSet
    Public Class SheetSet
        Public Property Root As New SubSet

        Public Shared Sub Activate(ByVal pass As String, ByVal title As String)
        End Sub

        ' The node, at any depth, whose Tag is obj, else Nothing.
        Public Shared Function GetNodeFromObject(ByVal obj As Object, ByVal nodes As TreeNodeCollection) As TreeNode
            For Each nod As TreeNode In nodes
                If nod.Tag Is obj Then Return nod
                Dim found = GetNodeFromObject(obj, nod.Nodes)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function
    End Class

    Public Class SubSet
        Public ReadOnly Property SubSets As New List(Of SubSet)
        Public ReadOnly Property Sheets As New List(Of Sheet)
    End Class

    Public Class Sheet
        Public Property FilePath As String
        Public Property LayoutHandle As String
        Public Property FoundLayoutName As String
    End Class

    Public Class dsdSet
    End Class

    Public Class dsdSheet
    End Class
End Namespace
