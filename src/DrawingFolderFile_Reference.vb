' Builds a tree of folders and drawing files and, for each drawing, lists the names of one kind of
' object it holds (layouts, blocks, layers, linetypes, or a custom kind filled by an event
' handler), filtered by a name wildcard. The type name and wildcard are stored only on the root of
' the tree, and every folder or file below reads them through its Parent chain. A DrawingFile
' reads its drawing once until Reload, keeps matching objects in one list and the rest in a hidden
' list, and caches an unfiltered copy per type and path in a shared dictionary so later files for
' the same drawing skip the database read. Folders open their drawings on demand and report them
' through OpenDrawingsDone. Option Compare Text makes the =, <>, Like and Select Case string
' comparisons here case-insensitive.
Option Compare Text
Imports Teigha.DatabaseServices

''' <summary>
''' One drawing on disk together with the named objects of the tree's type found in it; the two
''' object lists are Nothing before the first open and after Reload, and otherwise hold the found
''' objects split by the wildcard.
''' </summary>
Public Class DrawingFile
    '' Notice: all object names MUST be in UPPER CASE

    Public Tag As String

    Public Event WildCardChanged()

    ''' <summary>
    ''' Shared, so one handler sees every drawing read by any DrawingFile; it fires while the
    ''' transaction on the hidden database is still open, so handlers can read more from mDwg before
    ''' the database is disposed.
    ''' </summary>
    Public Shared Event DrawingDataIsGoingToClose(mDwg As AcadDrawing)

    ''' <summary>
    ''' Raised for any type name the built-in cases do not handle; handlers fill DwgObjs, which is
    ''' passed ByRef as the file's own list, and set DwgError to report a failure.
    ''' </summary>
    Public Shared Event GetCustomDrawingObjects(ByVal DwgFile As DrawingFile, ByRef DwgObjs As List(Of DrawingObject), ByRef DwgError As String)

    'date added to list saved drawing files
    Private Shared SavedDrawingFiles As New Dictionary(Of String, DrawingFile)
    'Call this when the drawing is saved. Do not call from commands
    Public Shared Sub ClearSavedDrawingFiles()
        ' Empties the shared cache for every drawing and type, so the next open of any file reads
        ' its drawing from disk again.
        SavedDrawingFiles.Clear()
    End Sub
    'Call this when the drawing is saved. Do not call from commands
    Public Shared Sub ClearSavedDrawingFiles(ByVal dwgpath As String)
        ' Keys are gathered first and removed in a second loop because removing from the
        ' dictionary while enumerating its Keys would throw. The path test is case-insensitive
        ' under Option Compare Text, and every type cached for that path is dropped.
        Dim myKeysToRemove As New List(Of String)
        For Each mKey As String In SavedDrawingFiles.Keys
            If SavedDrawingFiles(mKey).Path = dwgpath Then
                myKeysToRemove.Add(mKey)
            End If
        Next
        For Each mKey As String In myKeysToRemove
            SavedDrawingFiles.Remove(mKey)
        Next
    End Sub

    ''' <summary>
    ''' Holds the objects matching the wildcard, or all of them when it is empty or "*";
    ''' ObjectsHidden holds those filtered out or hidden by HideObject.
    ''' </summary>
    Private AllObjectsFound As List(Of DrawingObject)
    Private ObjectsHidden As List(Of DrawingObject)

    Private _Parent As DrawingFolder
    Private _ErrorMessage As String
    Public ReadOnly Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
    End Property
    Public ReadOnly Property Parent As DrawingFolder
        Get
            Return _Parent
        End Get
    End Property
    ''' <summary>
    ''' Climbs the folder chain to the topmost folder, the one that stores the type name and
    ''' wildcard; Nothing for a drawing with no folder.
    ''' </summary>
    Public ReadOnly Property Parent_Root As DrawingFolder
        Get
            If _Parent Is Nothing Then Return Nothing
            Dim mPar As DrawingFolder = _Parent
            Do Until mPar.Parent Is Nothing
                mPar = mPar.Parent
            Loop
            Return mPar
        End Get
    End Property
    ''' <summary>
    ''' Both properties return read-only views over the live lists, so they change as the lists
    ''' change; Nothing before the first open.
    ''' </summary>
    Friend ReadOnly Property HiddenDrawingObjects As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingObject)
        Get
            If ObjectsHidden Is Nothing Then
                Return Nothing
            Else
                Return ObjectsHidden.AsReadOnly
            End If
        End Get
    End Property
    Public ReadOnly Property DrawingObjects As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingObject)
        Get
            If AllObjectsFound Is Nothing Then
                Return Nothing
            Else
                Return AllObjectsFound.AsReadOnly
            End If
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(_Path)
        End Get
    End Property

    Private _Path As String
    Public ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property
    Private _ObjectType As String
    ''' <summary>
    ''' Only a parentless file keeps its own value; inside a folder tree the root folder's value is
    ''' returned and the setter does nothing, so all files of one tree share a single type.
    ''' </summary>
    Public Property ObjectTypeName As String
        Get
            If Parent Is Nothing Then
                Return _ObjectType.ToUpper
            Else
                Return _Parent.ObjectTypeName.ToUpper
            End If
        End Get
        Set(value As String)
            If Parent Is Nothing Then _ObjectType = value
        End Set
    End Property
    Private _ObjectName As String
    Public Property ObjectNameWildCard As String
        Get
            If Parent Is Nothing Then
                Return _ObjectName.ToUpper
            Else
                Return _Parent.ObjectNameWildCard.ToUpper
            End If
        End Get
        Friend Set(value As String)
            ' Only a root stores the value; a file in a folder re-filters against the root's
            ' value, which DrawingFolder's setter stores before reaching here. Re-filtering waits
            ' until the drawing has been opened, and only a parentless file raises
            ' WildCardChanged.
            If _Parent Is Nothing Then
                _ObjectName = value
            End If
            If AllObjectsFound IsNot Nothing Then
                UpdateFoundObjects()
            End If
            If _Parent Is Nothing Then
                RaiseEvent WildCardChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Drops the object lists and, only if the drawing had been opened, opens it again and raises
    ''' the done event. The shared cache entry for this type and path is still found, so the drawing
    ''' is reread from disk only after ClearSavedDrawingFiles removed it; a never-opened file is
    ''' left with Nothing lists.
    ''' </summary>
    Public Sub Reload()
        AllObjectsFound = Nothing
        ObjectsHidden = Nothing
        If _OpenedOnce = True Then
            _OpenedOnce = False
            OpenAndFindObjects()
        End If
    End Sub

    ''' <summary>
    ''' Moves an object between the visible and hidden lists, ignoring one not in the source list.
    ''' Needs an opened file, since both lists are Nothing before that. Manual hiding is not
    ''' remembered: the next wildcard change or UpdateWith puts every hidden object back before
    ''' filtering.
    ''' </summary>
    Public Sub HideObject(dwgObj As DrawingObject, Optional Hide As Boolean = True)
        If Hide = True Then
            If AllObjectsFound.Contains(dwgObj) = True Then
                AllObjectsFound.Remove(dwgObj)
                ObjectsHidden.Add(dwgObj)
            End If
        Else
            If ObjectsHidden.Contains(dwgObj) = True Then
                ObjectsHidden.Remove(dwgObj)
                AllObjectsFound.Add(dwgObj)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the split from scratch: hidden objects are appended back to the visible list, then
    ''' each name not matching the upper-cased wildcard with Like moves to a new hidden list. With
    ''' wildcard "A-1*", names "A-101" and "B-2" leave "B-2" hidden. Restored objects go to the end,
    ''' so layout tab order is not kept after a re-filter.
    ''' </summary>
    Private Sub UpdateFoundObjects()
        Dim myObjectNameWildCard As String = ObjectNameWildCard
        AllObjectsFound.AddRange(ObjectsHidden.ToArray)
        ObjectsHidden.Clear()
        ' Nothing, "" (vbNullString compares equal to it) and "*" all mean no filtering.
        If myObjectNameWildCard <> vbNullString And myObjectNameWildCard <> "*" Then
            Dim myRemoveObjects As New List(Of DrawingObject)
            For Each DwgObj As DrawingObject In AllObjectsFound
                If DwgObj.Name.ToUpper Like myObjectNameWildCard = False Then myRemoveObjects.Add(DwgObj)
            Next
            For Each DwgObj As DrawingObject In myRemoveObjects
                AllObjectsFound.Remove(DwgObj)
            Next
            ObjectsHidden = myRemoveObjects
        End If
        'take out objects
    End Sub

    ''' <summary>
    ''' Blocks construction without a path and parent.
    ''' </summary>
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Type name and wildcard are taken only when there is no parent; inside a folder they come
    ''' from the root, whose fields are already set when DrawingFolder builds its files.
    ''' </summary>
    Public Sub New(ByVal dwgPath As String, parent As DrawingFolder, objectName As String, objectnamewildcard As String, Optional OpenDrawingLater As Boolean = False)
        _Path = dwgPath
        _Parent = parent

        If parent Is Nothing Then
            If objectName IsNot Nothing Then
                _ObjectType = objectName
            Else
                _ObjectType = String.Empty
            End If
            If objectnamewildcard IsNot Nothing Then
                _ObjectName = objectnamewildcard
            Else
                _ObjectName = String.Empty
            End If
        End If

        ' An empty type name is opened at once even with OpenDrawingLater; that open reads nothing
        ' but marks the file done with empty lists. Otherwise OpenDrawingLater defers the database
        ' read to OpenAndFindObjects.
        If ObjectTypeName = vbNullString Or OpenDrawingLater = False Then
            OpenAndFindObjects_CallFromFolder()
        End If

    End Sub

    Private _OpenedOnce As Boolean
    Public ReadOnly Property DoneOpen As Boolean
        Get
            Return _OpenedOnce
        End Get
    End Property
    Public Event OpenDrawingsDone(cancelled As Boolean, dwgs As List(Of DrawingFile))
    ''' <summary>
    ''' Loads the objects if not yet done, then reports: a parentless file raises its own
    ''' OpenDrawingsDone with itself, while a file in a folder has the folder raise its event for
    ''' just this file; the folder's second load call does nothing because the file is already
    ''' marked opened.
    ''' </summary>
    Public Sub OpenAndFindObjects()
        OpenAndFindObjects_CallFromFolder()
        If Parent Is Nothing Then
            Dim DwgFiles As New List(Of DrawingFile)
            DwgFiles.Add(Me)
            RaiseEvent OpenDrawingsDone(False, DwgFiles)
        Else
            Parent.OpenAndFindObjects(False, Me)
        End If
    End Sub
    ''' <summary>
    ''' Does the load without raising any done event, so a folder can load many files and report
    ''' once. _OpenedOnce is set first, so every later call, including one after a failure, returns
    ''' at once until Reload resets it.
    ''' </summary>
    Public Sub OpenAndFindObjects_CallFromFolder()
        If _OpenedOnce = False Then
            _OpenedOnce = True
            AllObjectsFound = New List(Of DrawingObject)
            ObjectsHidden = New List(Of DrawingObject)

            ' An empty type name leaves both lists empty.
            If ObjectTypeName <> vbNullString Then

                'check if already imported previously, then dont import anymore
                Dim mDwgFiltered As String = ObjectTypeName & "|" & Path
                ' The cache key is the upper-case type name, a pipe and the full drawing path.
                ' Dictionary keys use the default comparer, so unlike the = tests here they are
                ' case-sensitive. A hit copies the cached unfiltered list and filters it with this
                ' file's wildcard.
                If SavedDrawingFiles.ContainsKey(mDwgFiltered) Then
                    Dim mDwg As DrawingFile = SavedDrawingFiles(mDwgFiltered)
                    Me.UpdateWith(mDwg)
                    Return
                End If

                Select Case ObjectTypeName
                    Case aw.Layout_Objects, aw.Layout_Names, aw.Block_Objects, aw.Block_Names, aw.Layer_Names, aw.Linetype_Names
                        Dim mDoc As Bricscad.ApplicationServices.Document = Nothing
                        Dim mDb As Database = Nothing
                        Try
                            ' mDoc comes back set when the drawing is served by a document, which
                            ' decides whether the Finally disposes the database.
                            mDb = OpenDwgAsHiddenDatabase(_Path, mDoc)
                            Dim mTrans As Transaction = NewTrans(mDb)
                            Dim mAcDwg As New AcadDrawing(mDb, mTrans)

                            Dim DwgObj As DrawingObject
                            Using mTrans
                                Select Case ObjectTypeName
                                    Case aw.Layout_Objects
                                        Dim lDBDict As DBDictionary = mTrans.GetObject(mDb.LayoutDictionaryId, OpenMode.ForRead)
                                        For Each lDictEntry As DBDictionaryEntry In lDBDict
                                            Dim lDBObj As Layout = mTrans.GetObject(lDictEntry.Value, OpenMode.ForRead)
                                            ' Layout_Objects leaves out the model layout;
                                            ' Layout_Names below keeps it. Both pass TabOrder so
                                            ' SortLayouts can order the layouts by tab.
                                            If lDBObj.ModelType = False Then
                                                DwgObj = New DrawingObject(lDBObj.LayoutName, Me, lDBObj.TabOrder)
                                                AllObjectsFound.Add(DwgObj)
                                            End If
                                        Next
                                        SortLayouts()
                                    Case aw.Layout_Names
                                        Dim lDBDict As DBDictionary = mTrans.GetObject(mDb.LayoutDictionaryId, OpenMode.ForRead)
                                        For Each lDictEntry As DBDictionaryEntry In lDBDict
                                            Dim lDBObj As Layout = mTrans.GetObject(lDictEntry.Value, OpenMode.ForRead)
                                            DwgObj = New DrawingObject(lDBObj.LayoutName, Me, lDBObj.TabOrder)
                                            AllObjectsFound.Add(DwgObj)
                                        Next
                                        SortLayouts()
                                    Case aw.Block_Objects, aw.Block_Names
                                        Dim IsNameOnly As Boolean = (ObjectTypeName = aw.Block_Names)
                                        For Each gObjId In mAcDwg.Blocks(OpenMode.ForRead)
                                            Dim mBlkTableRec As BlockTableRecord = mTrans.GetObject(gObjId, OpenMode.ForRead)
                                            ' Block_Objects keeps ordinary named blocks: not an
                                            ' xref, not a layout's block, not from an external
                                            ' reference and not anonymous. Block_Names instead
                                            ' keeps only records whose XrefStatus is anything
                                            ' other than NotAnXref.
                                            If (IsNameOnly = False AndAlso mBlkTableRec.XrefStatus = XrefStatus.NotAnXref) Then
                                                If (mBlkTableRec.IsLayout = False AndAlso mBlkTableRec.IsFromExternalReference = False AndAlso mBlkTableRec.IsAnonymous = False) Then
                                                    DwgObj = New DrawingObject(mBlkTableRec.Name, Me)
                                                    AllObjectsFound.Add(DwgObj)
                                                End If
                                            ElseIf (IsNameOnly = True) And mBlkTableRec.XrefStatus <> XrefStatus.NotAnXref Then
                                                DwgObj = New DrawingObject(mBlkTableRec.Name, Me)
                                                AllObjectsFound.Add(DwgObj)
                                            End If
                                        Next
                                    Case aw.Layer_Names
                                        For Each lObjId In mAcDwg.Layers(OpenMode.ForRead)
                                            Dim mDBObj As LayerTableRecord = mTrans.GetObject(lObjId, OpenMode.ForRead)
                                            ' Names containing a pipe, the form xref-dependent
                                            ' symbols take, are skipped; linetypes below follow
                                            ' the same rule.
                                            If mDBObj.Name.Contains("|") = False Then
                                                DwgObj = New DrawingObject(mDBObj.Name, Me)
                                                AllObjectsFound.Add(DwgObj)
                                            End If
                                        Next
                                    Case aw.Linetype_Names
                                        For Each lObjId In mAcDwg.Linetypes(OpenMode.ForRead)
                                            Dim mDBObj As LinetypeTableRecord = mTrans.GetObject(lObjId, OpenMode.ForRead)
                                            If mDBObj.Name.Contains("|") = False Then
                                                DwgObj = New DrawingObject(mDBObj.Name, Me)
                                                AllObjectsFound.Add(DwgObj)
                                            End If
                                        Next
                                End Select
                                ' Raised before filtering so handlers see the drawing while the
                                ' transaction is open; leaving the Using block then disposes the
                                ' transaction.
                                RaiseEvent DrawingDataIsGoingToClose(mAcDwg)
                                UpdateFoundObjects()
                                SortAllObjectsFound()
                            End Using

                        Catch ex As System.Exception
                            ' A failure keeps any objects added before it and leaves the message
                            ' in ErrorMessage; the cache entry below is still created, so the same
                            ' result is reused for this type and path.
                            _ErrorMessage = ex.Message
                        Finally
                            ' Only a database with no document behind it is disposed here.
                            If mDoc Is Nothing AndAlso mDb IsNot Nothing Then mDb.Dispose()
                        End Try

                        '- create new file object as unique and save into shared list
                        Dim ObjDwgFile As DrawingFile = New DrawingFile(Path, Nothing, ObjectTypeName, vbNullString, True)
                        ' The copy has no parent, an empty wildcard and OpenDrawingLater set, so
                        ' its constructor reads nothing and UpdateWith leaves it holding every
                        ' object found, visible and hidden. The DrawingObject instances are
                        ' shared, so their Parent stays this file.
                        ObjDwgFile.UpdateWith(Me)
                        SavedDrawingFiles.Add(mDwgFiltered, ObjDwgFile)

                    Case Else
                        ' Custom types are filled by GetCustomDrawingObjects handlers; the result
                        ' is neither cached nor filtered here, so the wildcard applies only from
                        ' its next change. With no handler the lists stay empty.
                        _ErrorMessage = vbNullString
                        RaiseEvent GetCustomDrawingObjects(Me, AllObjectsFound, _ErrorMessage)
                        _OpenedOnce = True
                End Select
            End If
        End If
    End Sub
    ''' <summary>
    ''' Replaces this file's lists with every object of source, visible and hidden, then re-filters
    ''' with this file's own wildcard, so the split follows this file, not source. Expects source's
    ''' two lists to be both set or both Nothing, as the open code leaves them.
    ''' </summary>
    Friend Sub UpdateWith(source As DrawingFile)
        _OpenedOnce = True
        AllObjectsFound = New List(Of DrawingObject)
        ObjectsHidden = New List(Of DrawingObject)

        If source.DrawingObjects IsNot Nothing Then
            For Each o As DrawingObject In source.DrawingObjects
                AllObjectsFound.Add(o)
            Next
            For Each xo As DrawingObject In source.HiddenDrawingObjects
                AllObjectsFound.Add(xo)
            Next
        End If

        UpdateFoundObjects()

        _ErrorMessage = source.ErrorMessage
    End Sub

    Private Sub SortLayouts()
        AllObjectsFound.Sort(New MySort)
    End Sub
    Private Class MySort
        Inherits System.Collections.Generic.Comparer(Of DrawingObject)

        ''' <summary>
        ''' Ascending by TabOrder; List.Sort is not stable, so equal tab orders may come out in any
        ''' order.
        ''' </summary>
        Public Overrides Function Compare(x As DrawingObject, y As DrawingObject) As Integer
            If x.TabOrder > y.TabOrder Then Return 1
            If x.TabOrder < y.TabOrder Then Return -1
            Return 0
        End Function
    End Class

    Public XTagObject As Object
    Public ImageIcon As System.Drawing.Image
    Private Sub SortAllObjectsFound()
    End Sub

End Class
''' <summary>
''' One named object found in a drawing; Parent is the file that first read it, which for objects
''' copied from the shared cache is not the file listing it. TabOrder is set only for layouts and is
''' 0 otherwise.
''' </summary>
Public Class DrawingObject
    Public Tag As String
    Public Desc As String
    '**requirements code selective layer prints
    '(1) Blocks with attributes ONLY
    '(2) Acad Layouts
    '    2.1 Model Space
    '    2.2 Paper Layout
    '    2.3 [WildCard] Paper Layouts

    Private _Name As String 'can be paper or modelspace layout, block name, layer name or linetype name
    Private _Parent As DrawingFile
    Private _Tab As Integer

    Public XTagObject As Object
    Public ReadOnly Property TabOrder As Integer
        Get
            Return _Tab
        End Get
    End Property
    Public ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property
    Public ReadOnly Property Parent As DrawingFile
        Get
            Return _Parent
        End Get
    End Property
    Private Sub New()

    End Sub
    Public Sub New(ByVal Name As String, ByVal Parent As DrawingFile, Optional TabOrder As Integer = 0)
        _Name = Name
        _Parent = Parent
        _Tab = TabOrder
    End Sub
End Class
''' <summary>
''' A folder node in the tree; the root stores the type name and wildcard, and every child folder
''' and file reads them through its Parent.
''' </summary>
Public Class DrawingFolder
    Private _Parent As DrawingFolder
    Private _SubFolders As New List(Of DrawingFolder)
    Private _DrawingFiles As New List(Of DrawingFile)

    Public ReadOnly Property Parent As DrawingFolder
        Get
            Return _Parent
        End Get
    End Property
    Public ReadOnly Property SubFolders As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingFolder)
        Get
            Return _SubFolders.AsReadOnly
        End Get
    End Property
    Public ReadOnly Property DrawingFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of DrawingFile)
        Get
            Return _DrawingFiles.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            ' Trailing slashes are trimmed because GetFileName returns an empty string for a path
            ' ending in a separator; a Nothing path gives an empty name.
            Return System.IO.Path.GetFileName(If(_Path, String.Empty).TrimEnd("/"c, "\"c))
        End Get
    End Property

    Private _Path As String
    Public ReadOnly Property Path As String
        Get
            Return _Path
        End Get
    End Property
    Private _ObjectType As String
    ''' <summary>
    ''' Read-only here; the root upper-cases its stored value and children pass it on unchanged. The
    ''' root's value is never Nothing, since the constructor defaults it to an empty string.
    ''' </summary>
    Public ReadOnly Property ObjectTypeName As String
        Get
            If Parent Is Nothing Then
                Return _ObjectType.ToUpper
            Else
                Return _Parent.ObjectTypeName
            End If
        End Get
    End Property
    Private _ObjectName As String
    Public Property ObjectNameWildCard As String
        Get
            If Parent Is Nothing Then
                Return _ObjectName.ToUpper
            Else
                Return _Parent.ObjectNameWildCard
            End If
        End Get
        Friend Set(value As String)
            ' Every drawing below re-filters against the new wildcard.
            If _Parent Is Nothing Then _ObjectName = value
            ' The root stores the value before these loops run, so each child, reading the
            ' wildcard through its parents, already sees the new one.
            For Each DwgFile As DrawingFile In _DrawingFiles
                DwgFile.ObjectNameWildCard = value
            Next
            For Each DwgFolder As DrawingFolder In _SubFolders
                DwgFolder.ObjectNameWildCard = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Holds a DrawingFile for each drawing and, unless NoSubFolder, a DrawingFolder for each
    ''' sub-folder; NoEmptyFolder leaves out sub-folders with no drawing in or below them. A path that
    ''' is empty or does not exist holds nothing.
    ''' </summary>
    Public Sub New(ByVal folderPath As String, parent As DrawingFolder, objectName As String, objectnamewildcard As String, Optional NoSubFolder As Boolean = False, Optional NoEmptyFolder As Boolean = False, Optional OpenDrawingLater As Boolean = False)
        _Path = folderPath
        _Parent = parent
        If parent Is Nothing Then
            _ObjectType = If(objectName, String.Empty)
            _ObjectName = If(objectnamewildcard, String.Empty)
        End If
        ' Fields are set before this early return, so an empty or missing folder still answers
        ' ObjectTypeName and ObjectNameWildCard.
        If folderPath = vbNullString OrElse System.IO.Directory.Exists(folderPath) = False Then Return

        Dim dwgPaths As String() = System.IO.Directory.GetFiles(folderPath, "*.dwg")
        ' Sorted so files and sub-folders keep name order; each new DrawingFile may read its
        ' drawing straight away unless OpenDrawingLater is set.
        Array.Sort(dwgPaths)
        For Each dwgPath As String In dwgPaths
            ' objectName and objectnamewildcard are ignored by a file that has a parent.
            _DrawingFiles.Add(New DrawingFile(dwgPath, Me, objectName, objectnamewildcard, OpenDrawingLater))
        Next
        If NoSubFolder = False Then
            Dim subPaths As String() = System.IO.Directory.GetDirectories(folderPath)
            Array.Sort(subPaths)
            For Each subPath As String In subPaths
                Dim DwgFolder As New DrawingFolder(subPath, Me, objectName, objectnamewildcard, NoSubFolder, NoEmptyFolder, OpenDrawingLater)
                ' Its own empty sub-folders are already left out, so any that remain hold drawings.
                If NoEmptyFolder = False OrElse DwgFolder.DrawingFiles.Count > 0 OrElse DwgFolder.SubFolders.Count > 0 Then
                    _SubFolders.Add(DwgFolder)
                End If
            Next
        End If
    End Sub

    Public Event OpenDrawingsDone(cancelled As Boolean, dwgs As List(Of DrawingFile))
    ''' <summary>
    ''' Opens DwgFile or, when it is Nothing, every drawing of this folder and, with
    ''' IncludeSubFolders, below it; then raises OpenDrawingsDone with them.
    ''' </summary>
    Public Sub OpenAndFindObjects(IncludeSubFolders As Boolean, DwgFile As DrawingFile)
        ' Files already opened are skipped by their own flag but still appear in the list the
        ' event reports; cancelled is always False here.
        Dim DwgFiles As New List(Of DrawingFile)
        If DwgFile IsNot Nothing Then
            DwgFiles.Add(DwgFile)
        Else
            AddDrawingFiles(DwgFiles, IncludeSubFolders)
        End If
        For Each mDwg As DrawingFile In DwgFiles
            mDwg.OpenAndFindObjects_CallFromFolder()
        Next
        RaiseEvent OpenDrawingsDone(False, DwgFiles)
    End Sub
    ''' <summary>
    ''' Depth first: this folder's files, then each sub-folder's in sorted order, so the reported
    ''' list follows the tree order.
    ''' </summary>
    Private Sub AddDrawingFiles(DwgFiles As List(Of DrawingFile), IncludeSubFolders As Boolean)
        DwgFiles.AddRange(_DrawingFiles)
        If IncludeSubFolders Then
            For Each DwgFolder As DrawingFolder In _SubFolders
                DwgFolder.AddDrawingFiles(DwgFiles, True)
            Next
        End If
    End Sub
End Class
