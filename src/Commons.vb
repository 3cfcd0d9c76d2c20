' Provides shared helpers for a CAD plugin. A Lisp function opens a drawing-object selection
' dialog and turns the chosen drawings and object names into a nested Lisp list. Other helpers map
' sheet-set and drawing items to tree nodes, read or rewrite a text entry in an Xrecord under the
' named objects dictionary, and match sheets to layouts by handle. Entry points call Activate on
' this and related classes before doing their work. Option Compare Text makes every string = and
' <> in this file ignore case, which affects path and handle matching.
Option Compare Text

Imports Bricscad.Runtime
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.Windows
Imports BrimeBex

''' <summary>
''' The private constructor leaves only shared members, so the class is never instantiated.
''' </summary>
Public Class Commons

    ''' <summary>
    ''' Set only by Activate, from the result of comparing the given pass.
    ''' </summary>
    Friend Shared bt As Boolean
    ''' <summary>
    ''' Stays Nothing until Activate runs, so MessageBoxShow shows no title before that.
    ''' </summary>
    Private Shared _MessageBoxTitle As String
    Private Sub New()
    End Sub
    ''' <summary>
    ''' With Option Compare Text, the comparison with the value from au.aw.z() ignores case.
    ''' </summary>
    Public Shared Sub Activate(ByVal pass As String, Optional ByVal MessageBoxTitle As String = "Example Software")
        bt = (pass = au.aw.z())
        _MessageBoxTitle = MessageBoxTitle
    End Sub
    Public Shared Sub MessageBoxShow(ByVal msg As String)
        MessageBox.Show(msg, _MessageBoxTitle)
    End Sub

    ''' <summary>
    ''' Returns a nested list such as (("a.dwg" ("X" "Y")) ("b.dwg" ("Z"))), one file path followed
    ''' by its object names. It returns Nothing when argument parsing fails or the dialog is
    ''' cancelled.
    ''' </summary>
    <LispFunction("l+SelectDrawingObjects")>
    Public Shared Function SelectObject(ByVal args As ResultBuffer) As ResultBuffer
        Commons1.Activate(au.aw.z())
        Toolbox.Commons1.Activate(au.aw.z())
        ' These defaults apply when the Lisp call passes fewer arguments. A caller can switch any
        ' flag off by passing nil in its position.
        Dim selectOpts As New SelectDwgObjectOptions With {.ObjectTypeName = au.aw.c(), .ObjectNameWildCard = au.aw.c(), .MultiSelect = True, .OpenDrawingLater = True, .NoEditWildcard = True}
        Try
            ' Any exception while reading the arguments writes a message to the command line and
            ' ends the call with Nothing.
            SetSelectDwgOpts(args, selectOpts)
        Catch ex As System.Exception
            Commons1.ThisEditor().WriteMessage(au.aw.aA())
            Return Nothing
        End Try
        Dim selObj = SelectDrawingObject(selectOpts)
        If selObj Is Nothing Then Return Nothing
        Dim results As New ResultBuffer
        results.Add(New TypedValue(LispDataType.ListBegin))
        ' Each pair must hold the file path at index 0 and a List(Of String) at index 1, or the
        ' late-bound casts throw.
        For Each pair In selObj
            Dim dwgfile As String = pair(0)
            Dim dwgobjname As List(Of String) = pair(1)
            results.Add(New TypedValue(LispDataType.Text, dwgfile))
            results.Add(New TypedValue(LispDataType.ListBegin))
            For Each obj In dwgobjname
                results.Add(New TypedValue(LispDataType.Text, obj))
            Next
            results.Add(New TypedValue(LispDataType.ListEnd))
        Next
        results.Add(New TypedValue(LispDataType.ListEnd))
        ' Runs only after a successful selection, because cancel and argument errors return
        ' earlier and skip it.
        DrawingFile.ClearSavedDrawingFiles()
        Return results
    End Function
    ''' <summary>
    ''' Arguments are read by position from 1 to 9, and anything past the ninth is ignored. ByRef
    ''' lets the changes reach the caller's variable even if the options type is a structure.
    ''' </summary>
    Private Shared Sub SetSelectDwgOpts(ByVal args As ResultBuffer, ByRef selectopts As SelectDwgObjectOptions)
        Dim count As Integer = 0
        For Each item In args
            count += 1
            Select Case count
                Case 1 'folder path
                    selectopts.FolderPath = item.Value.ToString
                Case 2 'Object type name
                    selectopts.ObjectTypeName = item.Value.ToString
                Case 3 'object name wildcard 
                    selectopts.ObjectNameWildCard = item.Value.ToString
                Case 4 'select multiple drawings
                    ' Any argument other than nil, such as T or a number, turns this flag on.
                    selectopts.MultiSelect = item.TypeCode <> LispDataType.Nil
                Case 5 ' do not include subfolders in search
                    selectopts.NoSubFolder = item.TypeCode <> LispDataType.Nil
                Case 6 'do not include folders without drawing files
                    selectopts.NoEmptyFolder = item.TypeCode <> LispDataType.Nil
                Case 7 ' do not open drawings in background
                    selectopts.OpenDrawingLater = item.TypeCode <> LispDataType.Nil
                Case 8 ' Only select from files in specified folder
                    selectopts.NoBrowseOtherFolder = item.TypeCode <> LispDataType.Nil
                Case 9 ' Don't allow wildcard edit
                    selectopts.NoEditWildcard = item.TypeCode <> LispDataType.Nil
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The form's SelectedObjects is returned only when the dialog ends with OK. Any other result
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function SelectDrawingObject(ByVal selectOpts As SelectDwgObjectOptions) As List(Of Object)
        Dim f As New frmSelectObjectDockable With {.Opts = selectOpts}

        If Application.ShowModalDialog(f) = DialogResult.OK Then
            ' The selection is read before Close; the form is disposed either way.
            Dim res = f.SelectedObjects
            f.Close()
            f.Dispose()
            Return res
        End If

        f.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Every GetNodeFromItem overload funnels into this call, so the search rules live in
    ''' SheetSet.GetNodeFromObject.
    ''' </summary>
    Public Shared Function GetNodeFromObject(ByVal obj As Object, ByVal Nods As TreeNodeCollection) As TreeNode
        Return AutoCAD_SheetSet.SheetSet.GetNodeFromObject(obj, Nods)
    End Function
    ''' <summary>
    ''' The typed overloads differ only in the parameter type. Each starts the search from the
    ''' tree's top-level node collection.
    ''' </summary>
    Public Shared Function GetNodeFromItem(ByVal sheetset As AutoCAD_SheetSet.SheetSet, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(sheetset, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(ByVal subset As AutoCAD_SheetSet.SubSet, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(subset, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(ByVal sheet As AutoCAD_SheetSet.Sheet, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(sheet, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(ByVal dwgFolder As DrawingFolder, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(dwgFolder, tv.Nodes)
    End Function
    Public Shared Function GetNodeFromItem(ByVal dwgFile As DrawingFile, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(dwgFile, tv.Nodes)
    End Function

    Public Shared Function GetNodeFromItem(ByVal dwgObj As DrawingObject, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(dwgObj, tv.Nodes)
    End Function

    Public Shared Function GetNodeFromItem(ByVal dsd As AutoCAD_SheetSet.dsdSet, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(dsd, tv.Nodes)
    End Function

    Public Shared Function GetNodeFromItem(ByVal dsdSh As AutoCAD_SheetSet.dsdSheet, ByVal tv As TreeView) As TreeNode
        Return GetNodeFromObject(dsdSh, tv.Nodes)
    End Function

    ''' <summary>
    ''' This is the reverse of the lookups above, because the item is kept in the node's Tag. A
    ''' Nothing node throws.
    ''' </summary>
    Public Shared Function GetItemFromNode(ByVal nod As TreeNode) As Object
        Return nod.Tag
    End Function
    ''' <summary>
    ''' With an argument, it rewrites the stored path and returns the previous one. Without an
    ''' argument it only reads. It returns nil when no path is found.
    ''' </summary>
    <LispFunction("l+GetAssociatedSheetSetPath")>
    Public Shared Function lispGetAssSheetSetPath(ByVal args As ResultBuffer) As TypedValue
        Dim newpath As String = Nothing
        Try
            ' A missing first argument throws, and the error is swallowed. newpath then stays
            ' Nothing and is passed on as setnewpath. The path is always looked up in the active
            ' document, not in a file.
            newpath = args.AsArray()(0).Value.ToString
        Catch ex As System.Exception

        End Try
        Dim sheetsetpath = GetAssociatedSheetSetPath(Application.DocumentManager.MdiActiveDocument.Database, newpath)
        If sheetsetpath Is Nothing Then Return New TypedValue(LispDataType.Nil)
        Return New TypedValue(LispDataType.Text, sheetsetpath)
    End Function

    ' Gets the associated sheetset data file path
    Public Shared Function GetAssociatedSheetSetPath(ByVal data As Database, Optional ByVal setnewpath As String = Nothing) As String
        ' Walks from the named objects dictionary to the application dictionary, then to the
        ' Xrecord, then to its text entries. A missing dictionary or application entry returns the
        ' au.aw.c() value, and a missing record returns Nothing.
        If data.NamedObjectsDictionaryId = ObjectId.Null Then Return au.aw.c()
        Using tr = data.TransactionManager.StartTransaction
            Dim namedobj = DirectCast(tr.GetObject(data.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)
            Dim appname As String = au.aw.aa()
            Dim appdicobjid As ObjectId
            ' GetAt throws when the key is absent. The error is swallowed and appdicobjid stays
            ' Null, so the next check returns early.
            Try
                appdicobjid = namedobj.GetAt(appname)
            Catch ex As System.Exception

            End Try

            If appdicobjid = ObjectId.Null Then Return au.aw.c()
            ' If the entry is not a dictionary, appdic is Nothing and the GetAt below throws
            ' inside its Try. appRecId then stays Null and the method returns Nothing.
            Dim appdic = TryCast(tr.GetObject(appdicobjid, OpenMode.ForRead), DBDictionary)
            Dim appRecId As ObjectId
            Dim key As String = au.aw.aB()
            Try
                appRecId = appdic.GetAt(key)
            Catch ex As System.Exception

            End Try

            If appRecId = ObjectId.Null Then Return Nothing

            Dim appRec = TryCast(tr.GetObject(appRecId, OpenMode.ForRead), Xrecord)
            Dim rb = New ResultBuffer
            Dim sheetsetpath As String = Nothing
            ' Without a new path, the loop stops at the first text entry and nothing is written.
            ' With a new path, the value returned is the last text entry seen. For example, data
            ' (1, "old", "x") with new path "p" becomes (1, "p", "p") and the method returns "x".
            For Each value In appRec.Data
                ' Every text entry is swapped for the new path, and all other entries are copied
                ' in their original order.
                If value.TypeCode = DxfCode.Text Then
                    sheetsetpath = value.Value.ToString
                    If setnewpath = au.aw.c() Then Exit For
                    appRec.UpgradeOpen()
                    rb.Add(New TypedValue(DxfCode.Text, setnewpath))
                Else
                    rb.Add(value)
                End If

            Next
            ' rb replaces the whole Data list, and only when a new path was given and a text entry
            ' was found.
            If setnewpath <> au.aw.c() AndAlso sheetsetpath <> au.aw.c() Then appRec.Data = rb
            ' The Commit is what keeps the Data change. Disposing the transaction without it would
            ' discard the write.
            tr.Commit()
            Return sheetsetpath
        End Using
    End Function

    ''' <summary>
    ''' Handles are compared as strings under Option Compare Text, so case differences still match.
    ''' </summary>
    Public Shared Sub FindLayout(ByVal sheet As AutoCAD_SheetSet.Sheet, ByVal mdwg As AcadDrawing)
        Dim tr = mdwg.Transaction
        Dim lyt As Layout = Nothing
        For Each entry As DictionaryEntry In mdwg.Layouts(OpenMode.ForRead)
            lyt = tr.GetObject(entry.Value, OpenMode.ForRead)

            If lyt.Handle.ToString = sheet.LayoutHandle Then Exit For
            ' The reset means lyt ends as Nothing when no layout matches, instead of holding the
            ' last layout checked.
            lyt = Nothing
        Next
        If lyt Is Nothing Then
            sheet.FoundLayoutName = au.aw.c()
            Return
        End If

        sheet.FoundLayoutName = lyt.LayoutName
    End Sub
    ''' <summary>
    ''' Opens each sheet's drawing once as a hidden database and resolves layouts for the sheets
    ''' that share that file path. sheetcol records the sheets already handled.
    ''' </summary>
    Public Shared Sub FindLayouts(ByVal sheetset As AutoCAD_SheetSet.SheetSet)

        AutoCAD_SheetSet.SheetSet.Activate(au.aw.z(), au.aw.c())
        Commons1.Activate(au.aw.z())
        Dim sheetcol As New List(Of AutoCAD_SheetSet.Sheet)
        For Each sbs As AutoCAD_SheetSet.SubSet In sheetset.Root.SubSets
            For Each sheet In sbs.Sheets

                ' A sheet already resolved through an earlier drawing is skipped, so its file is
                ' not opened again.
                If sheetcol.Contains(sheet) Then Continue For
                Dim dwg As Bricscad.ApplicationServices.Document = Nothing
                ' dwg comes back set when the drawing is open as a document that owns db. In that
                ' case Finally leaves db alone and disposes only a standalone database.
                Dim db As Database = Commons1.OpenDwgAsHiddenDatabase(sheet.FilePath, dwg)
                Try
                    Using tr As Transaction = db.TransactionManager.StartTransaction
                        Dim dwg_loc As New AcadDrawing(db, tr)
                        For Each newbs As AutoCAD_SheetSet.SubSet In sheetset.Root.SubSets
                            For Each newsheet As AutoCAD_SheetSet.Sheet In sbs.Sheets
                                ' File paths are compared without regard to case, because of
                                ' Option Compare Text.
                                If sheet.FilePath = newsheet.FilePath Then
                                    sheetcol.Add(sheet)
                                    FindLayout(newsheet, dwg_loc)
                                End If
                            Next
                        Next
                    End Using
                Finally
                    If dwg Is Nothing Then db.Dispose()
                End Try
            Next
        Next

    End Sub
End Class
