' Stand-in for AutoCAD's .NET API, which is not to be had here: only the types and members that the
' plug-in, the example and the tests call. One document, points typed on standard input, no renderer.
Namespace Autodesk.AutoCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)> Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        Public Sub New(ByVal globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Operator =(ByVal a As Point3d, ByVal b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(ByVal a As Point3d, ByVal b As Point3d) As Boolean
            Return Not a = b
        End Operator
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(ByVal target As DBObject)
            Me.Target = target
        End Sub
    End Structure

    Public MustInherit Class DBObject
        ''' <summary>
        ''' Here every object gets an id, even one never appended; in AutoCAD an object that is not
        ''' in a database has ObjectId.Null.
        ''' </summary>
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Friend Owner As BlockTableRecord

        ''' <summary>
        ''' Does nothing here, whereas AutoCAD gives the entity the database's current layer, color,
        ''' linetype and other defaults.
        ''' </summary>
        Public Sub SetDatabaseDefaults()
        End Sub
    End Class

    Public Class Polyline
        Inherits Entity
        Private ReadOnly Vertices As New List(Of (Point As Geometry.Point2d, Bulge As Double, StartWidth As Double, EndWidth As Double))
        Public Property Closed As Boolean

        Public Sub AddVertexAt(ByVal index As Integer, ByVal pt As Geometry.Point2d, ByVal bulge As Double, ByVal startWidth As Double, ByVal endWidth As Double)
            Vertices.Insert(index, (pt, bulge, startWidth, endWidth))
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Vertices.Count
            End Get
        End Property

        Public Function GetPoint2dAt(ByVal index As Integer) As Geometry.Point2d
            Return Vertices(index).Point
        End Function

        Public Function GetBulgeAt(ByVal index As Integer) As Double
            Return Vertices(index).Bulge
        End Function

        Public Function GetStartWidthAt(ByVal index As Integer) As Double
            Return Vertices(index).StartWidth
        End Function

        Public Function GetEndWidthAt(ByVal index As Integer) As Double
            Return Vertices(index).EndWidth
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly Entities As New List(Of Entity)

        ''' <summary>
        ''' Appends even though nothing opened the record for write; AutoCAD throws eNotOpenForWrite
        ''' when appending to a record opened ForRead.
        ''' </summary>
        Public Function AppendEntity(ByVal entity As Entity) As ObjectId
            entity.Owner = Me
            Entities.Add(entity)
            Return entity.ObjectId
        End Function

        Friend Sub Remove(ByVal entity As Entity)
            Entities.Remove(entity)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Select(Function(e) e.ObjectId).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits DBObject
        Private ReadOnly Records As New Dictionary(Of String, BlockTableRecord)(StringComparer.OrdinalIgnoreCase) From {{BlockTableRecord.ModelSpace, New BlockTableRecord()}}

        Default Public ReadOnly Property Item(ByVal name As String) As ObjectId
            Get
                Return Records(name).ObjectId
            End Get
        End Property
    End Class

    Public Class Database
        Public ReadOnly Property BlockTableId As ObjectId = New BlockTable().ObjectId
        Public ReadOnly Property TransactionManager As New TransactionManager()
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly Created As New List(Of Entity)
        Private Committed As Boolean

        ''' <summary>
        ''' The mode is ignored, so an object opened ForRead can still be changed; AutoCAD throws
        ''' when a read-only object is modified.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            Return id.Target
        End Function

        Public Sub AddNewlyCreatedDBObject(ByVal obj As Entity, ByVal add As Boolean)
            If add Then Created.Add(obj)
        End Sub

        Public Sub Commit()
            Committed = True
        End Sub

        ' Without Commit, the entities that the transaction created are taken out of their record.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only entities passed to AddNewlyCreatedDBObject with add True are undone; aborting a
            ' real AutoCAD transaction rolls back every change made in it.
            If Not Committed Then Created.ForEach(Sub(e) e.Owner?.Remove(e))
        End Sub
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Property WorkingDatabase As Database
            Get
                Return ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database
            End Get
        End Property
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
    End Class

    Public Class DocumentCollection
        Public ReadOnly Property MdiActiveDocument As New Document()
    End Class

    Public Class Document
        Public ReadOnly Property Editor As New EditorInput.Editor()
        Public ReadOnly Property Database As New DatabaseServices.Database()
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Enum PromptStatus
        OK
        Cancel
    End Enum

    Public Enum SamplerStatus
        OK
        NoChange
        Cancel
    End Enum

    Public Enum CursorType
        RubberBand
    End Enum

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus

        Friend Sub New(ByVal status As PromptStatus)
            Me.Status = status
        End Sub
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public ReadOnly Property Value As Geometry.Point3d

        Friend Sub New(ByVal status As PromptStatus, ByVal value As Geometry.Point3d)
            MyBase.New(status)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptPointOptions
        Public Property Message As String

        Public Sub New(ByVal message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class JigPromptPointOptions
        Inherits PromptPointOptions
        Public Property Cursor As CursorType
        Public Property UseBasePoint As Boolean

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class JigPrompts
        ''' <summary>
        ''' The cursor type and base point options are ignored here; AutoCAD uses them to draw the
        ''' rubber band while the point is dragged.
        ''' </summary>
        Public Function AcquirePoint(ByVal options As JigPromptPointOptions) As PromptPointResult
            Return Editor.ReadPoint(options.Message)
        End Function
    End Class

    Public MustInherit Class DrawJig
        Protected Friend MustOverride Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
        Protected Friend MustOverride Function WorldDraw(ByVal draw As GraphicsInterface.WorldDraw) As Boolean
    End Class

    Public Class Editor
        Public Function GetPoint(ByVal options As PromptPointOptions) As PromptPointResult
            Return ReadPoint(options.Message)
        End Function

        ' One pick of the drag: the jig samples the typed point, then draws its preview.
        Public Function Drag(ByVal jig As DrawJig) As PromptResult
            If jig.Sampler(New JigPrompts()) = SamplerStatus.Cancel Then Return New PromptResult(PromptStatus.Cancel)
            jig.WorldDraw(New GraphicsInterface.WorldDraw())
            Return New PromptResult(PromptStatus.OK)
        End Function

        ' Reads a point typed as x,y or x,y,z; an empty line or the end of input cancels, as Esc does.
        Friend Shared Function ReadPoint(ByVal message As String) As PromptPointResult
            Console.Write(message)
            Do
                Dim line As String = Console.ReadLine()
                If String.IsNullOrWhiteSpace(line) Then Return New PromptPointResult(PromptStatus.Cancel, Nothing)
                Dim parts() As String = line.Split(","c)
                Dim xyz(2) As Double
                Dim valid As Boolean = parts.Length = 2 Or parts.Length = 3
                For i As Integer = 0 To Math.Min(parts.Length, 3) - 1
                    valid = valid And Double.TryParse(parts(i), NumberStyles.Float, CultureInfo.InvariantCulture, xyz(i))
                Next
                If valid Then Return New PromptPointResult(PromptStatus.OK, New Geometry.Point3d(xyz(0), xyz(1), xyz(2)))
                Console.Write(vbLf & "Invalid point." & message)
            Loop
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface
    Public Class WorldDraw
        Public ReadOnly Property Geometry As New WorldGeometry()
    End Class

    ' No renderer: drawing an entity prints one line for it.
    Public Class WorldGeometry
        Public Function Draw(ByVal value As DatabaseServices.Entity) As Boolean
            Console.WriteLine(vbLf & "(preview: " & TypeName(value) & ")")
            Return True
        End Function
    End Class
End Namespace
