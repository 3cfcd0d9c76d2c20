' Stand-in for BricsCAD's .NET API: only the members that the plug-in and the host part call,
' with the host's signatures. A drawing here is plain text (see Database.ReadDwgFile).
Imports System.Windows.Forms

Namespace Bricscad.ApplicationServices
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection

        ''' <summary>
        ''' Shows the form with no owner window in this stub, unlike BricsCAD, which shows it as a
        ''' modal dialog owned by its main application window.
        ''' </summary>
        Public Shared Function ShowModalDialog(ByVal formToShow As Form) As DialogResult
            Return formToShow.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Private ReadOnly Documents As New List(Of Document)
        Public Property MdiActiveDocument As Document

        Public Function GetEnumerator() As IEnumerator(Of Document)
            Return Documents.GetEnumerator()
        End Function

        ' Opens the drawing as a new document and makes it the active one.
        Public Function Open(ByVal fileName As String) As Document
            Dim db As New Teigha.DatabaseServices.Database(False, False)
            db.ReadDwgFile(fileName, IO.FileShare.ReadWrite, True, "")
            Return Add(New Document(IO.Path.GetFullPath(fileName), db))
        End Function

        Friend Function Add(ByVal doc As Document) As Document
            Documents.Add(doc)
            MdiActiveDocument = doc
            Return doc
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Teigha.DatabaseServices.Database
        Public ReadOnly Property Editor As New EditorInput.Editor

        Friend Sub New(ByVal fileName As String, ByVal db As Teigha.DatabaseServices.Database)
            _Name = fileName
            _Database = db
        End Sub
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Public Class Editor
        ''' <summary>
        ''' Writes to the console in this stub, while BricsCAD writes the message to its command
        ''' line.
        ''' </summary>
        Public Sub WriteMessage(ByVal message As String)
            Console.WriteLine(message)
        End Sub
    End Class
End Namespace

Namespace Bricscad.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(ByVal globalName As String)
            _GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Teigha.Runtime
    Public Enum LispDataType
        Text = 5005
        ListBegin = 5016
        ListEnd = 5017
        Nil = 5019
        T_atom = 5021
    End Enum
End Namespace

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
        ForNotify
    End Enum

    Public Enum XrefStatus
        NotAnXref
        Resolved
    End Enum

    Public Enum DxfCode
        Text = 1
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(ByVal typeCode As Integer, Optional ByVal value As Object = Nothing)
            _TypeCode = CShort(typeCode)
            _Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly Items As New List(Of TypedValue)

        Public Sub New(ByVal ParamArray values() As TypedValue)
            Items.AddRange(values)
        End Sub

        Public Sub Add(ByVal value As TypedValue)
            Items.Add(value)
        End Sub

        Public Function AsArray() As TypedValue()
            Return Items.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TypedValue)
            Return Items.GetEnumerator()
        End Function
    End Class

    ' Points at its object; a default ObjectId equals Null.
    Public Structure ObjectId
        Public Shared ReadOnly Null As ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(ByVal target As DBObject)
            Obj = target
        End Sub

        Public Shared Operator =(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(ByVal a As ObjectId, ByVal b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
    End Structure

    ' Prints as hexadecimal.
    Public Structure Handle
        Private ReadOnly Number As Long

        Public Sub New(ByVal value As Long)
            Number = value
        End Sub

        Public Overrides Function ToString() As String
            Return Number.ToString("X")
        End Function
    End Structure

    Public Class DBObject
        Public Property Handle As Handle
        ' The transaction that opened the object last; it takes back the object's changes.
        Friend OpenedBy As Transaction

        ''' <summary>
        ''' Does nothing in this stub, and objects opened ForRead can be changed anyway. BricsCAD
        ''' reopens the object for write here and throws when an object open only for read is
        ''' changed.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Private ReadOnly Entries As New SortedDictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)

        ' Throws for a missing key, as the host does.
        Public Function GetAt(ByVal key As String) As ObjectId
            Return Entries(key)
        End Function

        Friend Function SetAt(ByVal key As String, ByVal value As DBObject) As DBObject
            If Not Entries.ContainsKey(key) Then Entries(key) = New ObjectId(value)
            Return Entries(key).Obj
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry)
            Return Entries.Select(Function(e) New DBDictionaryEntry(e.Key, e.Value)).GetEnumerator()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(ByVal entryKey As String, ByVal entryValue As ObjectId)
            _Key = entryKey
            _Value = entryValue
        End Sub

        Public Shared Widening Operator CType(ByVal entry As DBDictionaryEntry) As DictionaryEntry
            Return New DictionaryEntry(entry.Key, entry.Value)
        End Operator
    End Structure

    Public Class Xrecord
        Inherits DBObject
        Private _Data As ResultBuffer
        Public Property Data As ResultBuffer
            Get
                Return _Data
            End Get
            Set(value As ResultBuffer)
                Dim old = _Data
                If OpenedBy IsNot Nothing Then OpenedBy.Undo.Add(Sub() _Data = old)
                _Data = value
            End Set
        End Property
    End Class

    Public Class Layout
        Inherits DBObject
        Public Property LayoutName As String
        Public Property TabOrder As Integer
        Public Property ModelType As Boolean
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Friend ReadOnly Records As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator(Of ObjectId)
            Return Records.GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Property IsLayout As Boolean
        Public Property IsAnonymous As Boolean
        Public Property IsFromExternalReference As Boolean
        Public Property XrefStatus As XrefStatus
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    ' Objects change at once; Dispose takes the changes back unless Commit came first, as the
    ' host aborts a transaction that is not committed.
    Public Class Transaction
        Implements IDisposable
        Friend ReadOnly Undo As New List(Of Action)

        ''' <summary>
        ''' mode is ignored in this stub and every object comes back changeable, whereas BricsCAD
        ''' opens it in the given mode.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            id.Obj.OpenedBy = Me
            Return id.Obj
        End Function

        Public Sub Commit()
            Undo.Clear()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For i = Undo.Count - 1 To 0 Step -1
                Undo(i)()
            Next
            Undo.Clear()
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly NamedObjects As New DBDictionary
        Private ReadOnly Layouts As New DBDictionary
        Private ReadOnly Blocks As New BlockTable
        Private ReadOnly Layers As New LayerTable
        Private ReadOnly Linetypes As New LinetypeTable
        Public ReadOnly Property NamedObjectsDictionaryId As New ObjectId(NamedObjects)
        Public ReadOnly Property LayoutDictionaryId As New ObjectId(Layouts)
        Public ReadOnly Property BlockTableId As New ObjectId(Blocks)
        Public ReadOnly Property LayerTableId As New ObjectId(Layers)
        Public ReadOnly Property LinetypeTableId As New ObjectId(Linetypes)
        Public ReadOnly Property TransactionManager As New TransactionManager

        ''' <summary>
        ''' Both arguments are ignored in this stub, and the tables always start empty. BricsCAD,
        ''' with buildDefaultDrawing True, fills in default content.
        ''' </summary>
        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
        End Sub

        ' The stand-in drawing: one object a line, "KIND rest"; the object's handle is its line
        ' number. A line of another kind throws, as the host does for a damaged drawing.
        Public Sub ReadDwgFile(ByVal fileName As String, ByVal fileSharing As IO.FileShare, ByVal allowCPConversion As Boolean, ByVal password As String)
            Dim lines = IO.File.ReadAllLines(fileName)
            For i = 0 To lines.Length - 1
                Dim part = lines(i).Split(New Char() {" "c}, 2)
                Dim obj As DBObject
                Select Case part(0)
                    Case "LAYOUT" ' tab name; tab 0 is the model layout
                        Dim tabName = part(1).Split(New Char() {" "c}, 2)
                        obj = Layouts.SetAt(tabName(1), New Layout With {.TabOrder = CInt(tabName(0)), .LayoutName = tabName(1), .ModelType = (tabName(0) = "0")})
                        Blocks.Records.Add(New ObjectId(New BlockTableRecord With {.Name = "*" & tabName(1), .IsLayout = True}))
                    Case "BLOCK", "XREF"
                        Dim isXref = (part(0) = "XREF")
                        obj = New BlockTableRecord With {.Name = part(1), .IsAnonymous = part(1).StartsWith("*"), .IsFromExternalReference = isXref, .XrefStatus = If(isXref, XrefStatus.Resolved, XrefStatus.NotAnXref)}
                        Blocks.Records.Add(New ObjectId(obj))
                    Case "LAYER"
                        obj = New LayerTableRecord With {.Name = part(1)}
                        Layers.Records.Add(New ObjectId(obj))
                    Case "LINETYPE"
                        obj = New LinetypeTableRecord With {.Name = part(1)}
                        Linetypes.Records.Add(New ObjectId(obj))
                    Case "XRECORD" ' dictionary key text, in the named objects dictionary
                        Dim dicKeyText = part(1).Split(New Char() {" "c}, 3)
                        Dim dic As DBDictionary = NamedObjects.SetAt(dicKeyText(0), New DBDictionary)
                        obj = dic.SetAt(dicKeyText(1), New Xrecord With {.Data = New ResultBuffer(New TypedValue(DxfCode.Text, dicKeyText(2)))})
                    Case Else
                        Throw New Exception(String.Format("Damaged drawing {0}, line {1}", fileName, i + 1))
                End Select
                obj.Handle = New Handle(i + 1)
            Next
        End Sub

        ''' <summary>
        ''' Empty in this stub, whereas BricsCAD frees the database here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
