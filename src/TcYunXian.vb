' Adds an AutoCAD command: the user picks one corner, then drags the opposite corner while a
' polyline preview follows the cursor. The preview is either a chain of half-circle arcs around
' the rectangle or a wide closed rectangle. YunXian takes the first point, runs this class as a
' drag jig and, when the drag is accepted, writes the result to model space. On each cursor move
' Sampler rebuilds the polyline into Ent(0), and WorldDraw paints whatever Ent holds.
Imports System.Math
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Class TcYunXian
    Inherits Autodesk.AutoCAD.EditorInput.DrawJig
    '对象数组
    Dim Ent(0) As Entity
    ''' <summary>
    ''' StartPt is the fixed corner; EndPt is the last sampled point, compared with the next one to
    ''' skip needless rebuilds.
    ''' </summary>
    Dim StartPt As Point3d, EndPt As Point3d
    ''' <summary>
    ''' H is the polyline width and Diameter the spacing between arc vertices, both in drawing
    ''' units.
    ''' </summary>
    Dim H As Short = 90
    Dim Diameter As Long = 1000

    <CommandMethod("YunXian")> Public Sub YunXian()
        ' Any error in this command is suppressed, and execution continues with the next
        ' statement.
        On Error Resume Next

        ' n scales H and Diameter together; at 1 they stay 90 and 1000.
        Dim n As Double = 1
        H = 90 * n
        Diameter = 1000 * n

        If GetPoint(StartPt, "选择插入点: ") = False Then Exit Sub
        ' Seeding EndPt with StartPt makes a first sample at the picked point return NoChange.
        EndPt = StartPt

        Dim Ed As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim PR As PromptResult = Ed.Drag(Me)

        If PR.Status = PromptStatus.OK Then
            ' Ent holds one element, so this is 0 and the single polyline takes the first branch.
            Dim n_Sub As Short = Ent.Length - 1
            If n_Sub = 0 Then
                AddEnt(Ent(0))
            Else
                Dim ObjIDArr(n_Sub) As ObjectId
                For i As Short = 0 To Ent.Length - 1
                    ObjIDArr(i) = AddEnt(Ent(i))
                Next
            End If
        End If
    End Sub

    Protected Overrides Function Sampler(ByVal Prompts As Autodesk.AutoCAD.EditorInput.JigPrompts) As Autodesk.AutoCAD.EditorInput.SamplerStatus
        Dim JigPrOp As New JigPromptPointOptions(vbCrLf & "请指定下一点:")
        JigPrOp.Cursor = CursorType.RubberBand
        JigPrOp.UseBasePoint = False
        Dim PR As PromptPointResult = Prompts.AcquirePoint(JigPrOp)
        If PR.Status = PromptStatus.Cancel Then
            Return SamplerStatus.Cancel
        Else
            Dim Pt As Point3d = PR.Value

            ' An identical point means the preview is unchanged, so AutoCAD skips the redraw.
            If Pt = EndPt Then
                Return SamplerStatus.NoChange
            Else
                ' Sorting the two points into lower-left and upper-right corners lets the cursor
                ' be dragged in any direction.
                Dim ptLeftBottom As New Point3d(Min(StartPt.X, Pt.X), Min(StartPt.Y, Pt.Y), 0)
                Dim ptRightTop As New Point3d(Max(StartPt.X, Pt.X), Max(StartPt.Y, Pt.Y), 0)
                ' A bulge of tan(π/4) = 1 turns each segment into a half circle.
                Dim Bulge As Double = Tan(Math.PI / 4)
                Dim Pl As Polyline
                Dim Len As Long
                Dim Count_X As Short
                Dim LenY As Long
                Dim Count_Y As Short
                With ptRightTop
                    Len = .X - ptLeftBottom.X
                    ' Integer division floors the counts; start (0,0) and cursor (3500,2200) give
                    ' Count_X = 3 and Count_Y = 2.
                    Count_X = Len \ Diameter
                    LenY = .Y - ptLeftBottom.Y
                    Count_Y = LenY \ Diameter
                    Pl = New Polyline()
                    Pl.SetDatabaseDefaults()
                    ' Arcs are used once either side holds more than one Diameter and neither
                    ' holds none; otherwise a plain rectangle of width H is drawn.
                    If (Count_X > 1 Or Count_Y > 1) And Count_X > 0 And Count_Y > 0 Then
                        ' The arc outline is anchored at the upper-right corner and covers
                        ' Count·Diameter per side, so any remainder under one Diameter is dropped
                        ' at the left and bottom.
                        Dim ptLeftBottomNew As New Point3d(.X - Diameter * Count_X, .Y - Diameter * Count_Y, 0)
                        Dim ptLeftTopNew As New Point3d(.X - Diameter * Count_X, .Y, 0)
                        Dim ptRightBottomNew As New Point3d(.X, .Y - Diameter * Count_Y, 0)
                        ' Vertices run left, down, right, then up, ending back on the upper-right
                        ' corner. For 3×2 that is 2·(3+2)+1 = 11 vertices, at x 3500, 2500, 1500,
                        ' 500 and y 2200, 1200, 200. Each segment tapers from width 0 to H.
                        For i As Short = 0 To Count_X
                            Pl.AddVertexAt(i, New Point2d(.X - i * Diameter, .Y), Bulge, 0, H)
                        Next
                        For i As Short = 1 To Count_Y
                            Pl.AddVertexAt(Count_X + i, New Point2d(ptLeftTopNew.X, ptLeftTopNew.Y - i * Diameter), Bulge, 0, H)
                        Next
                        For i As Short = 1 To Count_X
                            Pl.AddVertexAt(Count_X + Count_Y + i, New Point2d(ptLeftBottomNew.X + i * Diameter, ptLeftBottomNew.Y), Bulge, 0, H)
                        Next
                        For i As Short = 1 To Count_Y
                            Pl.AddVertexAt(Count_X + Count_Y + Count_X + i, New Point2d(ptRightBottomNew.X, ptRightBottomNew.Y + i * Diameter), Bulge, 0, H)
                        Next
                    Else
                        ' Uses the full box corners at a constant width H, closed so the fourth
                        ' side is drawn.
                        Pl.AddVertexAt(0, New Point2d(.X, .Y), 0, H, H)
                        Pl.AddVertexAt(1, New Point2d(ptLeftBottom.X, .Y), 0, H, H)
                        Pl.AddVertexAt(2, New Point2d(ptLeftBottom.X, ptLeftBottom.Y), 0, H, H)
                        Pl.AddVertexAt(3, New Point2d(.X, ptLeftBottom.Y), 0, H, H)
                        Pl.Closed = True
                    End If
                End With
                ' WorldDraw shows this polyline on the next frame, and YunXian saves it.
                Ent(0) = Pl
                EndPt = Pt
                Return SamplerStatus.OK
            End If
        End If
    End Function

    Protected Overrides Function WorldDraw(ByVal Draw As Autodesk.AutoCAD.GraphicsInterface.WorldDraw) As Boolean
        For Each Item As Object In Ent
            Draw.Geometry.Draw(Item)
        Next
        ' True tells AutoCAD that no per-viewport drawing is needed.
        Return True
    End Function

    '获取点坐标
    Public Function GetPoint(ByRef PT1 As Autodesk.AutoCAD.Geometry.Point3d, Optional ByVal Prompt As String = "选择插入点: ") As Boolean
        Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim PtRes As PromptPointResult
        Dim PtOpts As PromptPointOptions = New PromptPointOptions("")
        PtOpts.Message = vbLf & Prompt
        PtRes = Doc.Editor.GetPoint(PtOpts)
        ' A cancelled or empty input returns False and leaves PT1 unchanged.
        If PtRes.Status <> PromptStatus.OK Then Return False
        PT1 = PtRes.Value
        Return True
    End Function

    '将实体添加到数据库
    Public Function AddEnt(ByVal E As Entity) As ObjectId
        Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim Db As Database = Doc.Database
        ' If anything throws before Commit, disposing the transaction aborts it, and the entity is
        ' not added.
        Using BTrans As Transaction = Db.TransactionManager.StartTransaction()
            Dim Btable As BlockTable = BTrans.GetObject(Db.BlockTableId, OpenMode.ForWrite)
            Dim btr As BlockTableRecord = BTrans.GetObject(Btable(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
            btr.AppendEntity(E)
            BTrans.AddNewlyCreatedDBObject(E, True)
            AddEnt = E.ObjectId
            BTrans.Commit()
        End Using
    End Function
End Class
