' Plays the host's part: loads the plug-in, runs each typed command, then prints model space.
Module Program
    Sub Main()
        ' Every public method in the "part" assembly that carries CommandMethodAttribute becomes a
        ' command, keyed by its GlobalName with case ignored, so "yunxian" finds "YunXian". Two
        ' commands with the same name make ToDictionary throw before any prompt.
        Dim Commands = Assembly.Load("part").GetTypes().SelectMany(Function(T) T.GetMethods()).
            Where(Function(M) M.GetCustomAttribute(Of CommandMethodAttribute)() IsNot Nothing).
            ToDictionary(Function(M) M.GetCustomAttribute(Of CommandMethodAttribute)().GlobalName, StringComparer.OrdinalIgnoreCase)
        Do
            Console.Write("Command: ")
            Dim Name As String = Console.ReadLine()?.Trim()
            ' ReadLine gives Nothing only at the end of input, which ends the loop. An empty line
            ' trims to "" and is reported as an unknown command.
            If Name Is Nothing Then Exit Do
            Dim Method As MethodInfo = Nothing
            If Not Commands.TryGetValue(Name, Method) Then
                Console.WriteLine("Unknown command """ & Name & """.")
                Continue Do
            End If
            ' Each run gets a fresh instance of the declaring class, which needs a parameterless
            ' constructor. Passing Nothing as the arguments means the command must take no
            ' parameters.
            Method.Invoke(Activator.CreateInstance(Method.DeclaringType), Nothing)
            PrintModelSpace()
        Loop
    End Sub

    Sub PrintModelSpace()
        Dim DB As Database = HostApplicationServices.WorkingDatabase
        Using Trans As Transaction = DB.TransactionManager.StartTransaction()
            Dim Btable As BlockTable = Trans.GetObject(DB.BlockTableId, OpenMode.ForRead)
            Dim Btr As BlockTableRecord = Trans.GetObject(Btable(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            Console.WriteLine()
            For Each Id As ObjectId In Btr
                ' The conversion assumes that every model-space entity is a Polyline; any other
                ' entity makes it fail.
                Dim Pl As Polyline = Trans.GetObject(Id, OpenMode.ForRead)
                Console.WriteLine("Polyline: {0} vertices, Closed: {1}", Pl.NumberOfVertices, Pl.Closed)
                For i As Integer = 0 To Pl.NumberOfVertices - 1
                    Dim Pt = Pl.GetPoint2dAt(i)
                    Console.WriteLine("  {0}, {1}, {2}, {3}, {4}", Pt.X, Pt.Y, Pl.GetBulgeAt(i), Pl.GetStartWidthAt(i), Pl.GetEndWidthAt(i))
                Next
            Next
        End Using
    End Sub
End Module
