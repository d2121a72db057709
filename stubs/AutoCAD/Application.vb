' Stand-in for AutoCAD's .NET API: the application and its documents, the editor (picks are asked on the console),
' colours, the plug-in interface and the COM wrappers. AutoCAD itself cannot run here.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        ''' <summary>Lets open forms repaint.</summary>
        Public Shared Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As EditorInput.Editor

        Public Sub New(name As String, database As Database)
            Me.Name = name : Me.Database = database : Editor = New EditorInput.Editor(database)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        ''' <summary>
        ''' The lock returned here holds nothing and its Dispose does nothing, whereas AutoCAD's
        ''' DocumentLock keeps the document locked for this caller until it is disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Namespace Core
        Public NotInheritable Class Application
            Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        End Class
    End Namespace
End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        OK = 5100
    End Enum

    ''' <summary>Filters on DXF codes 0 (type name), 8 (layer) and 1001 (XData application), wildcards as in Like.</summary>
    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()
        Public Sub New(value As TypedValue())
            values = value
        End Sub
        Friend Function Matches(e As Entity) As Boolean
            For Each v In values
                Dim pattern = CStr(v.Value).ToUpperInvariant
                ' Only codes 0, 8 and 1001 are checked here; a pair with any other DXF code is
                ' ignored and lets every entity through, where AutoCAD filters on it.
                Select Case v.TypeCode
                    ' Patterns go through VB Like, so a comma list such as LINE,ARC, which AutoCAD
                    ' reads as alternatives, matches nothing here.
                    Case 0 : If Not e.DxfName Like pattern Then Return False
                    Case 8 : If Not e.Layer.ToUpperInvariant Like pattern Then Return False
                    Case 1001
                        If e.XData Is Nothing OrElse Not e.XData.AsArray.Any(Function(x) x.TypeCode = 1001 AndAlso CStr(x.Value).ToUpperInvariant Like pattern) Then Return False
                End Select
            Next
            Return True
        End Function
    End Class

    Public Class SelectionSet
        Private ReadOnly ids As ObjectId()
        Friend Sub New(ids As ObjectId())
            Me.ids = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return ids.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return ids
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(ids As IEnumerable(Of ObjectId))
            If ids.Any Then Status = PromptStatus.OK : Value = New SelectionSet(ids.ToArray) Else Status = PromptStatus.Error
        End Sub
    End Class

    Public Class PromptEntityResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property ObjectId As ObjectId
        Friend Sub New(status As PromptStatus, id As ObjectId)
            Me.Status = status : ObjectId = id
        End Sub
    End Class

    ''' <summary>The command line: messages go to standard output, picks are typed as hex handles.</summary>
    Public Class Editor
        Private ReadOnly db As Database
        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Private Function Entities() As IEnumerable(Of Entity)
            Return db.ModelSpaceRecord.Entities.Where(Function(e) Not e.IsErased)
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return New PromptSelectionResult(Entities.Where(Function(e) filter.Matches(e)).Select(Function(e) e.ObjectId).ToList)
        End Function

        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            WriteMessage(vbLf & "Select objects (handles): ")
            Dim words = If(Console.ReadLine, "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            Return New PromptSelectionResult(Entities.Where(Function(e) words.Contains(e.Handle.ToString, StringComparer.OrdinalIgnoreCase) AndAlso filter.Matches(e)).Select(Function(e) e.ObjectId).ToList)
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            WriteMessage(vbLf & message)
            Dim word = If(Console.ReadLine, "").Trim
            Dim hit = Entities.FirstOrDefault(Function(e) String.Equals(e.Handle.ToString, word, StringComparison.OrdinalIgnoreCase))
            If hit Is Nothing Then Return New PromptEntityResult(If(word = "", PromptStatus.Cancel, PromptStatus.Error), ObjectId.Null)
            Return New PromptEntityResult(PromptStatus.OK, hit.ObjectId)
        End Function

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Console.Write(If(parameter.Length > 0, String.Format(message, parameter), message))
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface
End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
    End Enum

    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Private ReadOnly rgb As System.Drawing.Color

        Private Shared ReadOnly Palette As Integer() = {&HFFFFFF, &HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF, &H808080, &HC0C0C0}

        Private Sub New(method As ColorMethod, rgb As System.Drawing.Color)
            ColorMethod = method : Me.rgb = rgb
        End Sub

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color(ColorMethod.ByColor, System.Drawing.Color.FromArgb(red, green, blue))
        End Function

        ''' <summary>ACI 1 to 9 with their palette colours; ByLayer (256) and ByBlock (0) show as ACI 7.</summary>
        Public Shared Function FromColorIndex(colorMethod As ColorMethod, colorIndex As Short) As Color
            Dim i = If(colorIndex >= 1 AndAlso colorIndex <= 9, colorIndex, 7)
            ' Only ACI 1 to 9 are known here, and any other index given with ByAci throws, whereas
            ' AutoCAD accepts the whole ACI range.
            If colorMethod = ColorMethod.ByAci AndAlso i <> colorIndex Then Throw New ArgumentException("the stand-in knows ACI 1 to 9")
            Return New Color(colorMethod, System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(Palette(i))))
        End Function

        Public ReadOnly Property ColorValue As System.Drawing.Color
            Get
                Return rgb
            End Get
        End Property
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Interop.Common
    ''' <summary>The COM wrapper of an entity.</summary>
    Public Class AcadEntity
        Friend ReadOnly Ent As Entity
        Friend Sub New(ent As Entity)
            Me.Ent = ent
        End Sub
        Public ReadOnly Property Handle As String
            Get
                Return Ent.Handle.ToString
            End Get
        End Property
    End Class

    Public Class AcadBlockReference
        Inherits AcadEntity
        Friend Sub New(ent As BlockReference)
            MyBase.New(ent)
        End Sub

        ''' <summary>The parts go into the reference's own space, inside the open transaction if there is one.</summary>
        Public Function Explode() As Object()
            Dim parts As New DBObjectCollection, space = DirectCast(Ent.Owner, BlockTableRecord)
            Ent.Explode(parts)
            Dim ta = Ent.Db.TransactionManager.TopTransaction
            ta?.Opened(space)
            Dim res As New List(Of Object)
            For Each p As Entity In parts
                space.AppendEntity(p)
                ta?.AddNewlyCreatedDBObject(p, True)
                res.Add(If(TypeOf p Is BlockReference, New AcadBlockReference(DirectCast(p, BlockReference)), New AcadEntity(p)))
            Next
            Return res.ToArray
        End Function
    End Class
End Namespace
