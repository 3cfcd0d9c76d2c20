Imports Bricscad.ApplicationServices
Imports BrimeBex.AutoCAD_SheetSet
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

' One class, so that the tests run one after another: they share the host's documents and the
' drawing cache.
Public Class PlugInTests
    ''' <summary>
    ''' Each ";" becomes a line break when written out. The theory below expects layouts in number
    ''' order, not file order, Model only among the names, no *U1 block, the Site xref as the one
    ''' block name, and no Site| layers or linetypes.
    ''' </summary>
    Private Const Drawing As String = "LAYOUT 0 Model;LAYOUT 2 A102;LAYOUT 1 A101;BLOCK Door;BLOCK *U1;XREF Site;" &
        "LAYER 0;LAYER Walls;LAYER Site|Roads;LINETYPE Continuous;LINETYPE Site|Dash"

    ' Writes stand-in drawings ("name", "line;line", ...) into a new temporary folder.
    Private Shared Function Dwgs(ParamArray nameAndLines() As String) As String
        ' A random folder name gives each call a fresh folder, so one test's files never show up
        ' in another test's folder.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        ' Arguments come in name and content pairs, so i takes the values 0, 2, 4…; an odd count
        ' fails at i + 1.
        For i = 0 To nameAndLines.Length - 1 Step 2
            Dim file = IO.Path.Combine(folder, nameAndLines(i))
            ' This creates the folder itself and any subfolder in the name, such as "sub" for
            ' "sub/c.dwg".
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, nameAndLines(i + 1).Replace(";", vbLf))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Names are joined in list order, so the assertions check the order as well as the contents,
    ''' and an empty list gives "".
    ''' </summary>
    Private Shared Function Names(ByVal dwg As DrawingFile) As String
        Return String.Join(",", dwg.DrawingObjects.Select(Function(o) o.Name))
    End Function

    ' Runs the steps on the open dialog from a WinForms Timer while the dialog is modal.
    Private Shared Sub OnDialog(ByVal steps As Action(Of frmSelectObjectDockable))
        ' The Tick handler runs on the message loop that the modal dialog keeps running, so
        ' OnDialog must be called before the call that shows the dialog.
        Dim tmr As New Timer With {.Interval = 200}
        AddHandler tmr.Tick, Sub()
                                 ' The timer stops first so that the steps run only once.
                                 tmr.Stop()
                                 Dim f = System.Windows.Forms.Application.OpenForms.OfType(Of frmSelectObjectDockable)().First()
                                 Try
                                     steps(f)
                                 Catch ex As System.Exception
                                     ' Cancelling on any exception closes the modal dialog, so the
                                     ' waiting call returns and the test fails on its assertions
                                     ' instead of hanging.
                                     f.btnCancel.PerformClick()
                                 End Try
                             End Sub
        tmr.Start()
    End Sub

    <Fact>
    Public Sub SelectDrawingObjects_ReturnsTheCheckedObjectsOfEachDrawing()
        Dim folder = Dwgs("a.dwg", "LAYOUT 0 Model;LAYOUT 2 A102;LAYOUT 1 A101", "sub/c.dwg", "LAYOUT 1 C301")
        Application.DocumentManager.Open(IO.Path.Combine(folder, "a.dwg"))
        ' No timer is running yet, so this call must return Nothing without showing the dialog.
        Assert.Null(Commons.SelectObject(Nothing))
        OnDialog(Sub(f)
                     ' The root node is the folder. Its subfolder "sub" comes before a.dwg, so
                     ' c.dwg sits one level deeper, under Nodes(0).
                     Dim c = f.tvObjects.Nodes(0).Nodes(0).Nodes(0), a = f.tvObjects.Nodes(0).Nodes(1)
                     a.Expand()
                     c.Expand()
                     ' The checked objects come back as A101 A102, although a.dwg lists A102
                     ' first.
                     a.Nodes(0).Checked = True
                     a.Nodes(1).Checked = True
                     c.Nodes(0).Checked = True
                     f.btnOK.PerformClick()
                 End Sub)
        Dim res = Commons.SelectObject(New ResultBuffer(New TypedValue(LispDataType.Text, folder),
            New TypedValue(LispDataType.Text, "Layout_Objects"), New TypedValue(LispDataType.Text, "*")))
        ' The result buffer is flattened into tokens, with list markers shown as parentheses, so
        ' the nesting can be compared as one string.
        Dim lisp = res.AsArray().Select(Function(v) If(v.TypeCode = LispDataType.ListBegin, "(", If(v.TypeCode = LispDataType.ListEnd, ")", v.Value)))
        ' The expected result is one list of path and name-list pairs, with the subfolder's
        ' drawing first.
        Assert.Equal($"( {folder}/sub/c.dwg ( C301 ) {folder}/a.dwg ( A101 A102 ) )", String.Join(" ", lisp))
    End Sub

    <Fact>
    Public Sub SelectDrawingObject_KeepsChecksInOneDrawingAndChecksADrawingsObjects()
        ' c.dwg cannot be read, so its node is expected to show the error message.
        Dim folder = Dwgs("a.dwg", "LAYER Walls;LAYER Doors", "b.dwg", "LAYER 0;LAYER Windows", "c.dwg", "NOT A DRAWING")
        Dim opts As New SelectDwgObjectOptions With {.FolderPath = folder, .ObjectTypeName = "Layer_Names", .NoBrowseOtherFolder = True}
        Dim shown As String = Nothing
        OnDialog(Sub(f)
                     Dim a = f.tvObjects.Nodes(0).Nodes(0), b = f.tvObjects.Nodes(0).Nodes(1), c = f.tvObjects.Nodes(0).Nodes(2)
                     ' With the W* filter, a.dwg shows only Walls and b.dwg shows only Windows,
                     ' which gives the counts 1 and 1.
                     f.txtWildCard.Text = "W*"
                     ' NoBrowseOtherFolder hides the browse button, while the wildcard box stays
                     ' editable.
                     shown = String.Join(" ", f.btnBrowse.Visible, f.txtWildCard.ReadOnly, a.Nodes.Count, b.Nodes.Count,
                                         c.Nodes(0).Text = DirectCast(c.Tag, DrawingFile).ErrorMessage)
                     a.Nodes(0).Checked = True
                     ' Checking all of b.dwg after an object of a.dwg leaves only b.dwg in the
                     ' result. Only its visible object, Windows, is included, not 0.
                     b.Checked = True
                     f.btnOK.PerformClick()
                 End Sub)
        Dim res = Commons.SelectDrawingObject(opts)
        Assert.Equal("False False 1 1 True", shown)
        Assert.Equal(1, res.Count)
        Assert.Equal(IO.Path.Combine(folder, "b.dwg"), res(0)(0))
        ' Each result row holds the drawing path at index 0 and its list of names at index 1.
        Dim objNames As List(Of String) = res(0)(1)
        Assert.Equal({"Windows"}, objNames)
        ' Cancelling the dialog makes SelectDrawingObject return Nothing.
        OnDialog(Sub(f) f.btnCancel.PerformClick())
        Assert.Null(Commons.SelectDrawingObject(opts))
    End Sub

    <Fact>
    Public Sub GetAssociatedSheetSetPath_ReadsAndReplacesThePathInTheActiveDrawing()
        Dim folder = Dwgs("a.dwg", "XRECORD aa aB /sets/old.dst", "b.dwg", "XRECORD aa other /sets/x.dst", "c.dwg", "LAYER 0")
        Application.DocumentManager.Open(IO.Path.Combine(folder, "a.dwg"))
        Assert.Equal("/sets/old.dst", Commons.lispGetAssSheetSetPath(Nothing).Value)
        ' Passing a path returns the path stored before and saves the new one, as the next read
        ' shows.
        Assert.Equal("/sets/old.dst", Commons.lispGetAssSheetSetPath(New ResultBuffer(New TypedValue(LispDataType.Text, "/sets/new.dst"))).Value)
        Assert.Equal("/sets/new.dst", Commons.lispGetAssSheetSetPath(Nothing).Value)
        Application.DocumentManager.Open(IO.Path.Combine(folder, "b.dwg"))
        ' The record in b.dwg gives nil, and c.dwg, which has no record, gives empty text instead.
        Assert.Equal(LispDataType.Nil, CType(Commons.lispGetAssSheetSetPath(Nothing).TypeCode, LispDataType))
        Application.DocumentManager.Open(IO.Path.Combine(folder, "c.dwg"))
        Assert.Equal("", Commons.lispGetAssSheetSetPath(Nothing).Value)
    End Sub

    <Fact>
    Public Sub FindLayouts_NamesEachSheetsLayoutByItsHandle()
        ' The layout is on line 11, so its handle is B.
        Dim dwg = IO.Path.Combine(Dwgs("a.dwg", String.Concat(Enumerable.Range(1, 10).Select(Function(i) "LAYER L" & i & ";")) & "LAYOUT 1 A111"), "a.dwg")
        ' No line has handle FF, so that sheet is expected to get an empty layout name rather than
        ' keep Nothing.
        Dim found As New Sheet With {.FilePath = dwg, .LayoutHandle = "B"}, unknown As New Sheet With {.FilePath = dwg, .LayoutHandle = "FF"}
        Dim sheetset As New SheetSet
        ' The sheets sit inside a subset, not in Root, so FindLayouts has to walk down through the
        ' subsets.
        sheetset.Root.SubSets.Add(New SubSet)
        sheetset.Root.SubSets(0).Sheets.AddRange({found, unknown})
        Commons.FindLayouts(sheetset)
        Assert.Equal("A111", found.FoundLayoutName)
        Assert.Equal("", unknown.FoundLayoutName)
    End Sub

    <Fact>
    Public Sub GetNodeFromItem_FindsANestedNodeAndItsItem()
        Dim dwgObj As New DrawingObject("A101", Nothing)
        Dim tv As New TreeView
        ' The object is three levels deep, so the lookup must search nested nodes, not only the
        ' top level.
        tv.Nodes.Add("folder").Nodes.Add("drawing").Nodes.Add("A101").Tag = dwgObj
        Assert.Same(dwgObj, Commons.GetItemFromNode(Commons.GetNodeFromItem(dwgObj, tv)))
    End Sub

    <Fact>
    Public Sub Activate_WithAWrongKeyLeavesThePlugInUnactivated()
        Commons.Activate("not the key", "Title")
        Assert.False(Commons.bt)
    End Sub

    <Theory>
    <InlineData("Layout_Objects", "A101,A102")>
    <InlineData("Layout_Names", "Model,A101,A102")>
    <InlineData("Block_Objects", "Door")>
    <InlineData("Block_Names", "Site")>
    <InlineData("Layer_Names", "0,Walls")>
    <InlineData("Linetype_Names", "Continuous")>
    <InlineData(Nothing, "")>
    Public Sub DrawingFile_ListsEachTypeByItsRules(ByVal type As String, ByVal expected As String)
        ' Each case writes its own copy of the drawing. A type of Nothing gives no objects.
        Assert.Equal(expected, Names(New DrawingFile(IO.Path.Combine(Dwgs("a.dwg", Drawing), "a.dwg"), Nothing, type, "*")))
    End Sub

    <Fact>
    Public Sub DrawingFile_FiltersByItsWildcardAndHidesObjects()
        Dim dwg As New DrawingFile(IO.Path.Combine(Dwgs("a.dwg", Drawing), "a.dwg"), Nothing, "Layer_Names", "W*")
        Assert.Equal("Walls", Names(dwg))
        ' Changing the wildcard filters again without reopening the file. Walls stays first here,
        ' while after the unhide below the list is back in 0, Walls order.
        dwg.ObjectNameWildCard = "*"
        Assert.Equal("Walls,0", Names(dwg))
        Dim walls = dwg.DrawingObjects(0)
        ' HideObject hides by default. Passing False shows the object again.
        dwg.HideObject(walls)
        Assert.Equal("0", Names(dwg))
        dwg.HideObject(walls, False)
        Assert.Equal("0,Walls", Names(dwg))
    End Sub

    <Fact>
    Public Sub DrawingFile_ServesASecondReadFromTheCacheUntilCleared()
        Dim path = IO.Path.Combine(Dwgs("a.dwg", "LAYER Old"), "a.dwg")
        Dim reads As Integer
        ' The event counts actual reads of the file. A cached read does not raise it.
        Dim onRead As DrawingFile.DrawingDataIsGoingToCloseEventHandler = Sub(mDwg) reads += 1
        AddHandler DrawingFile.DrawingDataIsGoingToClose, onRead
        Try
            Dim dwg As New DrawingFile(path, Nothing, "Layer_Names", "*")
            IO.File.WriteAllText(path, "LAYER New")
            ' The file was rewritten, but Reload still shows Old and the count stays at 1, because
            ' the cache is keyed by path.
            dwg.Reload()
            Assert.Equal("Old 1", Names(dwg) & " " & reads)
            DrawingFile.ClearSavedDrawingFiles(path)
            dwg.Reload()
            Assert.Equal("New 2", Names(dwg) & " " & reads)
        Finally
            ' The event is Shared, so the handler is removed even on failure; otherwise it would
            ' stay attached for the later tests.
            RemoveHandler DrawingFile.DrawingDataIsGoingToClose, onRead
        End Try
    End Sub

    <Fact>
    Public Sub DrawingFile_TakesCustomTypesFromTheEventAndReportsAnUnreadableDrawing()
        Dim onCustom As DrawingFile.GetCustomDrawingObjectsEventHandler =
            Sub(dwgFile As DrawingFile, ByRef dwgObjs As List(Of DrawingObject), ByRef dwgError As String) dwgObjs.Add(New DrawingObject(dwgFile.ObjectTypeName, dwgFile))
        AddHandler DrawingFile.GetCustomDrawingObjects, onCustom
        Try
            ' "Sheets" is not a built-in type, so only the handler supplies objects, even for a
            ' file that does not exist. The expected SHEETS shows that the type name comes back in
            ' upper case.
            Assert.Equal("SHEETS", Names(New DrawingFile("x.dwg", Nothing, "Sheets", "*")))
        Finally
            RemoveHandler DrawingFile.GetCustomDrawingObjects, onCustom
        End Try
        Dim broken As New DrawingFile(IO.Path.Combine(Dwgs("b.dwg", "NOT A DRAWING"), "b.dwg"), Nothing, "Layer_Names", "*")
        Assert.NotEmpty(broken.ErrorMessage)
        Assert.Empty(broken.DrawingObjects)
    End Sub

    <Fact>
    Public Sub DrawingFolder_HonoursItsOptionsAndPassesTheWildcardDown()
        Dim folder = Dwgs("a.dwg", "LAYER Walls", "sub/c.dwg", "LAYER Windows;LAYER 1")
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "empty"))
        Dim all As New DrawingFolder(folder, Nothing, "Layer_Names", "*")
        ' Subfolders are expected in name order, and the empty folder is kept by default.
        Assert.Equal({"empty", "sub"}, all.SubFolders.Select(Function(f) f.Name))
        Assert.True(all.DrawingFiles(0).DoneOpen)
        Assert.Empty(New DrawingFolder(folder, Nothing, "Layer_Names", "*", NoSubFolder:=True).SubFolders)
        Assert.Equal({"sub"}, New DrawingFolder(folder, Nothing, "Layer_Names", "*", NoEmptyFolder:=True).SubFolders.Select(Function(f) f.Name))
        Dim later As New DrawingFolder(folder, Nothing, "Layer_Names", "*", OpenDrawingLater:=True)
        Dim opened As List(Of DrawingFile) = Nothing
        AddHandler later.OpenDrawingsDone, Sub(cancelled, dwgs) opened = dwgs
        ' OpenDrawingLater leaves each drawing unopened until OpenAndFindObjects runs.
        Assert.False(later.DrawingFiles(0).DoneOpen)
        later.OpenAndFindObjects(True, Nothing)
        ' The drawings are reported top folder first, then the subfolder, by name without
        ' extension.
        Assert.Equal({"a", "c"}, opened.Select(Function(d) d.Name))
        later.ObjectNameWildCard = "W*"
        ' SubFolders(1) is "sub" because "empty" comes first. Setting the wildcard on the folder
        ' reaches the drawings in its subfolders.
        Assert.Equal("Windows", Names(later.SubFolders(1).DrawingFiles(0)))
    End Sub
End Class
