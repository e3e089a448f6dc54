<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a .in job the way a user does, through mainbatch, in a folder of its own.
''' </summary>
Module Job
    Public Dir As String

    Function Run(ByVal text As String, ByVal ParamArray extra() As String) As String
        Dir = IO.Path.Combine(IO.Path.GetTempPath(), "cogo" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Dir)
        Dim infile As String = IO.Path.Combine(Dir, "job.in")
        Dim outfile As String = IO.Path.Combine(Dir, "job.txt")
        IO.File.WriteAllText(infile, text.Replace("|", vbLf))
        Dim args As New List(Of String) From {infile, outfile, "test"}
        args.AddRange(extra)
        mainbatch(args.ToArray())
        Return IO.File.ReadAllText(outfile)
    End Function

    Function Side(ByVal name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(Dir, name))
    End Function
End Module
