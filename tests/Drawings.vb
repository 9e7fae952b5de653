<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Writes stand-in drawings to a fresh folder and runs items on them as the host does.</summary>
Module Drawings
    Function Folder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Function Write(ByVal dir As String, ByVal name As String, ByVal lines As IEnumerable(Of String)) As String
        File.WriteAllLines(Path.Combine(dir, name), lines)
        Return Path.Combine(dir, name)
    End Function

    ''' <summary>Runs the item on the drawing; returns the saved drawing's lines and what was printed.</summary>
    Function Run(ByVal item As CBoxBase, ByVal drawing As String, ByRef printed As String, Optional ByRef ok As Boolean = False) As String()
        Dim doc As New Document(drawing)
        Dim out As New StringWriter, consoleOut As TextWriter = Console.Out
        Console.SetOut(out)
        Try
            ok = item.executeFunction(doc)
        Finally
            Console.SetOut(consoleOut)
        End Try
        printed = out.ToString
        doc.Database.SaveAs(drawing & ".result")
        Return File.ReadAllLines(drawing & ".result")
    End Function
End Module
