Option Compare Text

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices

Module Commons1

    ''' <summary>
    ''' bt is True only after the last Activate call passed a string equal to au.aw.z(); under
    ''' Option Compare Text the comparison ignores letter case.
    ''' </summary>
    Private bt As Boolean
    Public Sub Activate(ByVal pass As String)
        bt = (pass = au.aw.z())
    End Sub

    ''' <summary>
    ''' Throws when no document is active, since MdiActiveDocument is then Nothing.
    ''' </summary>
    Public Function ThisEditor() As Bricscad.EditorInput.Editor
        Return Application.DocumentManager.MdiActiveDocument.Editor
    End Function

    ''' <summary>
    ''' The document's database when the drawing is open, else a new database read from the file
    ''' and doc Nothing; the caller disposes that one.
    ''' </summary>
    Public Function OpenDwgAsHiddenDatabase(ByVal dwgPath As String, ByRef doc As Document) As Database
        doc = Nothing
        For Each mDoc As Document In Application.DocumentManager
            ' dwgPath is made a full path before the compare, and Option Compare Text ignores
            ' case, so a relative or differently cased path still finds the open document.
            If mDoc.Name = IO.Path.GetFullPath(dwgPath) Then
                doc = mDoc
                Return mDoc.Database
            End If
        Next
        ' An empty database with no document. ReadDwgFile fills it, and an unreadable file throws
        ' to the caller.
        Dim mDb As New Database(False, True)
        mDb.ReadDwgFile(dwgPath, IO.FileShare.Read, True, au.aw.c())
        Return mDb
    End Function

    ''' <summary>
    ''' The caller owns the transaction and must Commit before disposing it, or the host rolls its
    ''' changes back.
    ''' </summary>
    Public Function NewTrans(ByVal db As Database) As Transaction
        Return db.TransactionManager.StartTransaction()
    End Function
End Module

''' <summary>
''' Holds a database and a transaction it does not own. Each getter opens its table through that
''' transaction, so the results are usable only while the caller keeps the transaction open.
''' </summary>
Public Class AcadDrawing
    Private _Database As Database
    Private _Transaction As Transaction

    Public Sub New(ByVal db As Database, ByVal tr As Transaction)
        _Database = db
        _Transaction = tr
    End Sub
    Public ReadOnly Property Transaction As Transaction
        Get
            Return _Transaction
        End Get
    End Property
    Public Function Layouts(ByVal mode As OpenMode) As DBDictionary
        Return _Transaction.GetObject(_Database.LayoutDictionaryId, mode)
    End Function
    Public Function Blocks(ByVal mode As OpenMode) As BlockTable
        Return _Transaction.GetObject(_Database.BlockTableId, mode)
    End Function
    Public Function Layers(ByVal mode As OpenMode) As LayerTable
        Return _Transaction.GetObject(_Database.LayerTableId, mode)
    End Function
    Public Function Linetypes(ByVal mode As OpenMode) As LinetypeTable
        Return _Transaction.GetObject(_Database.LinetypeTableId, mode)
    End Function
End Class

''' <summary>
''' A class, so SetSelectDwgOpts and the dialog share and change one instance. Options that are
''' never set stay Nothing or False.
''' </summary>
Public Class SelectDwgObjectOptions
    Public FolderPath As String
    Public ObjectTypeName As String
    Public ObjectNameWildCard As String
    Public MultiSelect As Boolean
    Public NoSubFolder As Boolean
    Public NoEmptyFolder As Boolean
    Public OpenDrawingLater As Boolean
    Public NoBrowseOtherFolder As Boolean
    Public NoEditWildcard As Boolean
End Class
