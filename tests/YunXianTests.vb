' Runs the YunXian command as the host does, with the points typed on standard input.
Public Class YunXianTests
    ''' <summary>
    ''' The working database is shared by every test and keeps what earlier runs drew. Run therefore
    ''' counts the polylines first and returns only those appended after. The typed text replaces
    ''' standard input, which Editor.ReadPoint reads.
    ''' </summary>
    Private Shared Function Run(ByVal Typed As String) As Polyline()
        Dim Before As Integer = ModelSpace().Length
        Console.SetIn(New IO.StringReader(Typed))
        Call New TcYunXian().YunXian()
        Return ModelSpace().Skip(Before).ToArray()
    End Function

    Private Shared Function ModelSpace() As Polyline()
        Dim DB As Database = HostApplicationServices.WorkingDatabase
        Using Trans As Transaction = DB.TransactionManager.StartTransaction()
            Dim Btable As BlockTable = Trans.GetObject(DB.BlockTableId, OpenMode.ForRead)
            Dim Btr As BlockTableRecord = Trans.GetObject(Btable(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            ' The conversion assumes that model space holds only polylines.
            Return Btr.Select(Function(Id) CType(Trans.GetObject(Id, OpenMode.ForRead), Polyline)).ToArray()
        End Using
    End Function

    Private Shared Function Vertices(ByVal Pl As Polyline) As String()
        Return Enumerable.Range(0, Pl.NumberOfVertices).Select(Function(i) $"{Pl.GetPoint2dAt(i).X},{Pl.GetPoint2dAt(i).Y}").ToArray()
    End Function

    <Fact> Public Sub WideAreaDrawsCloudOfTaperedSemicircles()
        ' The expected path steps in 1000-unit chords from 3500,2200 left along y=2200, down
        ' x=500, right along y=200 and up x=3500. That gives eleven vertices and ten chords. Bulge
        ' 1 makes each chord a semicircle, and the width tapers from 0 to 90. The path ends at its
        ' start but is left open.
        Dim Pl As Polyline = Assert.Single(Run("0,0" & vbLf & "3500,2200" & vbLf))
        Assert.Equal({"3500,2200", "2500,2200", "1500,2200", "500,2200", "500,1200", "500,200",
                      "1500,200", "2500,200", "3500,200", "3500,1200", "3500,2200"}, Vertices(Pl))
        For i As Integer = 0 To Pl.NumberOfVertices - 1
            ' Compared to 9 decimal places, since the bulge is a computed Double.
            Assert.Equal(1, Pl.GetBulgeAt(i), 9)
            Assert.Equal(0, Pl.GetStartWidthAt(i))
            Assert.Equal(90, Pl.GetEndWidthAt(i))
        Next
        Assert.False(Pl.Closed)
    End Sub

    ' A side with no whole arc gets the rectangle too, however long the other side is.
    <Theory>
    <InlineData(800, 600)>
    <InlineData(500, 3000)>
    <InlineData(3500, 500)>
    Public Sub SmallAreaDrawsClosedRectangle(ByVal X As Integer, ByVal Y As Integer)
        Dim Pl As Polyline = Assert.Single(Run("0,0" & vbLf & $"{X},{Y}" & vbLf))
        ' The rectangle starts at the typed second corner and runs counterclockwise through the
        ' origin.
        Assert.Equal({$"{X},{Y}", $"0,{Y}", "0,0", $"{X},0"}, Vertices(Pl))
        For i As Integer = 0 To 3
            Assert.Equal(0, Pl.GetBulgeAt(i))
            Assert.Equal(90, Pl.GetStartWidthAt(i))
            Assert.Equal(90, Pl.GetEndWidthAt(i))
        Next
        Assert.True(Pl.Closed)
    End Sub

    <Fact> Public Sub CornersInEitherOrderGiveTheSameOutline()
        ' Typing the far corner first must still give the same vertices in the same order.
        Dim Pl As Polyline = Assert.Single(Run("3500,2200" & vbLf & "0,0" & vbLf))
        Assert.Equal(Vertices(Assert.Single(Run("0,0" & vbLf & "3500,2200" & vbLf))), Vertices(Pl))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("0,0" & vbLf)>
    Public Sub CancelAddsNothing(ByVal Typed As String)
        ' The extra line feed gives an empty line, which cancels the first prompt when nothing was
        ' typed and the second prompt after "0,0".
        Assert.Empty(Run(Typed & vbLf))
    End Sub
End Class
