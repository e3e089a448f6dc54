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

    ''' <summary>
    ''' Runs act while a timer hands each modal box that opens to seen, then cancels it unless seen
    ''' answered it.
    ''' </summary>
    Sub Answering(ByVal act As Action, ByVal seen As Action(Of Windows.Forms.Form))
        Dim t As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                   If f.Modal Then
                                       seen(f)
                                       If f.DialogResult = Windows.Forms.DialogResult.None Then f.DialogResult = Windows.Forms.DialogResult.Cancel
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            act()
        Finally
            t.Stop()
        End Try
    End Sub

    Function Side(ByVal name As String) As String
        Return IO.File.ReadAllText(IO.Path.Combine(Dir, name))
    End Function
End Module
