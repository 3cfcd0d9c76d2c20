Option Compare Text

''' <summary>
''' The selection dialog: the folder's drawings and each drawing's objects, in a tree with check boxes.
''' Each node's Tag is its item: a DrawingFolder, a DrawingFile or a DrawingObject.
''' </summary>
Public Class frmSelectObjectDockable
    Inherits Form

    ''' <summary>
    ''' Must be filled before the form loads. The Load handler reads each option from it, and
    ''' ShowFolder reads it again after every browse.
    ''' </summary>
    Public Opts As New SelectDwgObjectOptions
    Friend WithEvents txtFolder As New TextBox With {.ReadOnly = True, .Dock = DockStyle.Fill}
    Friend WithEvents btnBrowse As New Button With {.Text = "Browse...", .Dock = DockStyle.Right}
    Friend WithEvents txtWildCard As New TextBox With {.Dock = DockStyle.Fill}
    Friend WithEvents tvObjects As New TreeView With {.CheckBoxes = True, .Dock = DockStyle.Fill}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
    ''' <summary>
    ''' Nothing until Load calls ShowFolder. Load sets the wildcard text first, which raises
    ''' TextChanged, so txtWildCard_TextChanged must check for Nothing.
    ''' </summary>
    Private RootFolder As DrawingFolder
    ''' <summary>
    ''' Guards AfterCheck against itself, since the handler sets Checked on other nodes and each
    ''' such change raises AfterCheck again.
    ''' </summary>
    Private Checking As Boolean

    Public Sub New()
        Dim pnlFolder As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        pnlFolder.Controls.AddRange(New Control() {txtFolder, btnBrowse, New Label With {.Text = "Folder:", .Dock = DockStyle.Left, .Width = 70}})
        Dim pnlWildCard As New Panel With {.Dock = DockStyle.Top, .Height = 26}
        pnlWildCard.Controls.AddRange(New Control() {txtWildCard, New Label With {.Text = "Wildcard:", .Dock = DockStyle.Left, .Width = 70}})
        Dim pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 34}
        pnlButtons.Controls.AddRange(New Control() {btnCancel, btnOK})
        ' Docked controls are laid out from the end of the collection back to the start. The
        ' button bar and the two top panels take their edges first, and the tree fills what is
        ' left.
        Controls.AddRange(New Control() {tvObjects, pnlWildCard, pnlFolder, pnlButtons})
        ' Enter and Esc press OK and Cancel. Each button's DialogResult closes the modal dialog
        ' with that result, which SelectDrawingObject tests.
        AcceptButton = btnOK
        CancelButton = btnCancel
        Text = "Select drawing objects"
        Size = New Drawing.Size(420, 520)
        StartPosition = FormStartPosition.CenterScreen
    End Sub

    Private Sub frmSelectObjectDockable_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtWildCard.Text = Opts.ObjectNameWildCard
        txtWildCard.ReadOnly = Opts.NoEditWildcard
        btnBrowse.Visible = Not Opts.NoBrowseOtherFolder
        ShowFolder(Opts.FolderPath)
    End Sub

    Private Sub ShowFolder(ByVal folderPath As String)
        txtFolder.Text = folderPath
        tvObjects.Nodes.Clear()
        ' The wildcard comes from the text box, not from Opts, so a wildcard typed before browsing
        ' carries over to the new folder.
        RootFolder = New DrawingFolder(folderPath, Nothing, Opts.ObjectTypeName, txtWildCard.Text, Opts.NoSubFolder, Opts.NoEmptyFolder, Opts.OpenDrawingLater)
        AddFolderNode(RootFolder, tvObjects.Nodes).Expand()
        ' The drawings were read as the folder was made; their objects come in like later ones.
        If Opts.OpenDrawingLater = False Then RootFolder.OpenAndFindObjects(True, Nothing)
    End Sub

    Private Function AddFolderNode(ByVal DwgFolder As DrawingFolder, ByVal nodes As TreeNodeCollection) As TreeNode
        ' The Tag links the node back to its item, and GetItemFromNode and GetNodeFromItem rely on
        ' it.
        Dim FolderNode As TreeNode = nodes.Add(DwgFolder.Name)
        FolderNode.Tag = DwgFolder
        AddHandler DwgFolder.OpenDrawingsDone, AddressOf DwgFolder_OpenDrawingsDone
        For Each SubFolder As DrawingFolder In DwgFolder.SubFolders
            AddFolderNode(SubFolder, FolderNode.Nodes)
        Next
        For Each DwgFile As DrawingFile In DwgFolder.DrawingFiles
            Dim DwgNode As TreeNode = FolderNode.Nodes.Add(DwgFile.Name)
            DwgNode.Tag = DwgFile
            ' A placeholder, so that the drawing can be expanded and read.
            If DwgFile.DoneOpen = False Then DwgNode.Nodes.Add("...")
        Next
        Return FolderNode
    End Function

    ''' <summary>
    ''' The node of each drawing in dwgs is found by its Tag and rebuilt by ShowObjects.
    ''' </summary>
    Private Sub DwgFolder_OpenDrawingsDone(cancelled As Boolean, dwgs As List(Of DrawingFile))
        For Each DwgFile As DrawingFile In dwgs
            ShowObjects(Commons.GetNodeFromItem(DwgFile, tvObjects))
        Next
    End Sub

    ''' <summary>
    ''' Lists the drawing's objects under its node, checked as before, or the error that kept the
    ''' drawing from being read.
    ''' </summary>
    Private Sub ShowObjects(ByVal DwgNode As TreeNode)
        ' Ticked names are taken before the nodes are cleared, so a rebuild keeps ticks by name.
        ' Example: o1 is ticked and the list is now o1 and o3, so o1 stays ticked and o3 is ticked
        ' only if the drawing node is.
        Dim DwgFile As DrawingFile = Commons.GetItemFromNode(DwgNode)
        Dim CheckedNames As New List(Of String)
        For Each ObjNode As TreeNode In DwgNode.Nodes
            If ObjNode.Checked Then CheckedNames.Add(ObjNode.Text)
        Next
        DwgNode.Nodes.Clear()
        If DwgFile.ErrorMessage <> vbNullString Then
            ' This message node has no Tag, so SelectedObjects passes over it.
            DwgNode.Nodes.Add(DwgFile.ErrorMessage)
            Return
        End If
        For Each DwgObj As DrawingObject In DwgFile.DrawingObjects
            Dim ObjNode As TreeNode = DwgNode.Nodes.Add(DwgObj.Name)
            ObjNode.Tag = DwgObj
            ' Each assignment raises AfterCheck. When that runs outside a check event with
            ' MultiSelect off, a ticked object here unchecks every node outside its drawing.
            ObjNode.Checked = DwgNode.Checked OrElse CheckedNames.Contains(DwgObj.Name)
        Next
    End Sub

    Private Sub tvObjects_BeforeExpand(sender As Object, e As TreeViewCancelEventArgs) Handles tvObjects.BeforeExpand
        Dim DwgFile = TryCast(Commons.GetItemFromNode(e.Node), DrawingFile)
        ' Folder and object nodes give Nothing from the TryCast, so only an unread drawing starts
        ' a read.
        If DwgFile IsNot Nothing AndAlso DwgFile.DoneOpen = False Then DwgFile.OpenAndFindObjects()
    End Sub

    Private Sub tvObjects_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles tvObjects.AfterCheck
        If Checking Then Return
        Checking = True
        Dim DwgNode As TreeNode = e.Node
        ' For an object node, the drawing is its parent. A folder node gives no DrawingFile, so
        ' ticking a folder changes nothing else.
        If TypeOf Commons.GetItemFromNode(e.Node) Is DrawingObject Then DwgNode = e.Node.Parent
        Dim DwgFile = TryCast(Commons.GetItemFromNode(DwgNode), DrawingFile)
        If DwgFile IsNot Nothing Then
            If DwgNode Is e.Node Then
                ' Checking a drawing checks its objects; a drawing not yet read is read first.
                If DwgFile.DoneOpen = False Then DwgFile.OpenAndFindObjects()
                For Each ObjNode As TreeNode In DwgNode.Nodes
                    ObjNode.Checked = DwgNode.Checked
                Next
            End If
            ' Without MultiSelect, checks stay within one drawing.
            If Opts.MultiSelect = False AndAlso e.Node.Checked Then
                ' Example: a.dwg and its o1 are ticked, then b.dwg is ticked. b.dwg's objects were
                ' just ticked above and are kept, while a.dwg, o1 and any folder nodes are
                ' unchecked.
                For Each nod As TreeNode In AllNodes(tvObjects.Nodes)
                    If nod IsNot DwgNode AndAlso nod.Parent IsNot DwgNode Then nod.Checked = False
                Next
            End If
        End If
        Checking = False
    End Sub

    Private Sub txtWildCard_TextChanged(sender As Object, e As EventArgs) Handles txtWildCard.TextChanged
        If RootFolder Is Nothing Then Return
        ' Only drawings already read are redrawn; unread ones keep their placeholder node.
        RootFolder.ObjectNameWildCard = txtWildCard.Text
        For Each DwgNode As TreeNode In AllNodes(tvObjects.Nodes)
            Dim DwgFile = TryCast(Commons.GetItemFromNode(DwgNode), DrawingFile)
            If DwgFile IsNot Nothing AndAlso DwgFile.DoneOpen Then ShowObjects(DwgNode)
        Next
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using dlg As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
            ' A new folder rebuilds the tree from scratch, so every check made so far is lost.
            If dlg.ShowDialog(Me) = DialogResult.OK Then ShowFolder(dlg.SelectedPath)
        End Using
    End Sub

    ''' <summary>
    ''' For each drawing whose node or any object node is checked, in tree order: its path and the
    ''' names of its checked objects.
    ''' </summary>
    Public ReadOnly Property SelectedObjects As List(Of Object)
        Get
            ' Example: a.dwg ticked, with o2 ticked and o1 not, gives {path, [o2]}. b.dwg ticked
            ' but unread gives {path, []}, since its "..." node has no Tag. Each entry is the
            ' Object() pair that SelectObject reads.
            Dim res As New List(Of Object)
            For Each DwgNode As TreeNode In AllNodes(tvObjects.Nodes)
                Dim DwgFile = TryCast(Commons.GetItemFromNode(DwgNode), DrawingFile)
                If DwgFile Is Nothing Then Continue For
                Dim ObjNames As New List(Of String)
                For Each ObjNode As TreeNode In DwgNode.Nodes
                    Dim DwgObj = TryCast(Commons.GetItemFromNode(ObjNode), DrawingObject)
                    If ObjNode.Checked AndAlso DwgObj IsNot Nothing Then ObjNames.Add(DwgObj.Name)
                Next
                If DwgNode.Checked OrElse ObjNames.Count > 0 Then res.Add(New Object() {DwgFile.Path, ObjNames})
            Next
            Return res
        End Get
    End Property

    ' Every node, in tree order.
    Private Function AllNodes(ByVal nodes As TreeNodeCollection) As List(Of TreeNode)
        ' Depth first, each node before its children, as a fresh list on every call.
        Dim res As New List(Of TreeNode)
        For Each nod As TreeNode In nodes
            res.Add(nod)
            res.AddRange(AllNodes(nod.Nodes))
        Next
        Return res
    End Function
End Class
