Imports System.Windows.Forms

''' <summary>
''' The editor window through the real default-instance form. A modal box the code
''' opens is answered by a timer on the same thread.
''' </summary>
Public Class WindowTests

    Private Shared Function Editor() As Project1.COGOEDIT
        Dim f As Project1.COGOEDIT = Global.Project1.My.MyProject.Forms.COGOEDIT
        f.Show()
        Return f
    End Function

    <Fact>
    Sub EditorOpensRunsAndShowsTheReport()
        Job.Run("EOJ")
        ' A dot in the folder's name: the report still goes beside the job.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(Job.Dir, "survey.v2")).FullName
        Dim infile As String = IO.Path.Combine(folder, "edit.in")
        IO.File.WriteAllText(infile, "STR 1 0 0" & vbLf & "STR 2 30 40" & vbLf)
        Dim f As Project1.COGOEDIT = Editor()
        f.OpenFile(infile)
        Assert.Contains("edit.in", f.Text)
        f.Text1.AppendText(vbLf & "DIS 1 2")
        f.RunFile()
        Assert.Contains("   From pt.     1 to pt.     2   Dist=       50.0000", f.Text1.Text)
        ' Run again with the report on screen runs its job again.
        f.RunFile()
        Assert.Contains("   From pt.     1 to pt.     2   Dist=       50.0000", f.Text1.Text)
        Assert.Contains("edit.txt", f.Text)
        Assert.True(f.Visible)
        Assert.Contains("DIS 1 2", IO.File.ReadAllText(infile))
        Assert.Contains("Dist=       50.0000", IO.File.ReadAllText(IO.Path.Combine(folder, "edit.txt")))
        Assert.False(IO.File.Exists(IO.Path.Combine(Job.Dir, "survey.txt")))
    End Sub

    <Fact>
    Sub FindAndReplaceInTheEditor()
        Dim f As Project1.COGOEDIT = Editor()
        f.Text1.Text = "STR 1 0 0 str STRING STR"
        Dim d As New Project1.Dialog1
        d.Show()
        d.TextBox1.Text = "STR"
        d.TextBox2.Text = "STO"
        d.CheckBox1.Checked = True
        d.CheckBox2.Checked = True
        f.Text1.SelectionStart = 0
        d.btnFind.PerformClick()
        Assert.Equal(0, f.Text1.SelectionStart)
        d.btnFind.PerformClick()
        Assert.Equal(21, f.Text1.SelectionStart)
        d.btnReplace.PerformClick()
        Assert.Equal("STR 1 0 0 str STRING STO", f.Text1.Text)
        ' Replace All ignores the whole word and case boxes.
        Job.Answering(Sub() d.btnReplaceAll.PerformClick(), Sub(m) Return)
        Assert.Equal("STO 1 0 0 STO STOING STO", f.Text1.Text)
        ' An empty replacement leaves the caret at the old match start, where the next match begins.
        f.Text1.Text = "aaX"
        d.TextBox1.Text = "a"
        d.TextBox2.Text = ""
        d.CheckBox1.Checked = False
        f.Text1.SelectionStart = 0
        Job.Answering(Sub()
                          d.btnReplace.PerformClick()
                          d.btnReplace.PerformClick()
                      End Sub, Sub(m) Return)
        Assert.Equal("X", f.Text1.Text)
        d.Close()
    End Sub

    <Fact>
    Sub PrintPreviewsFiftyLinesAPage()
        Dim f As Project1.COGOEDIT = Editor()
        f.Text1.Text = String.Join(vbLf, Enumerable.Range(1, 120).Select(Function(i) "line " & i))
        Dim pages As Integer = 0
        Job.Answering(Sub() f.PrintFile(),
                  Sub(m)
                      Dim p As PrintPreviewDialog = TryCast(m, PrintPreviewDialog)
                      If p Is Nothing Then Return
                      ' Mono's preview needs an installed printer, so the pages are drawn here on a
                      ' bitmap through the document the preview was given.
                      Dim onpage = GetType(Drawing.Printing.PrintDocument).GetMethod("OnPrintPage",
                          Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                      Using b As New Drawing.Bitmap(850, 1100), g As Drawing.Graphics = Drawing.Graphics.FromImage(b)
                          Dim e As Drawing.Printing.PrintPageEventArgs
                          Do
                              e = New Drawing.Printing.PrintPageEventArgs(g, New Drawing.Rectangle(0, 0, 850, 1100), New Drawing.Rectangle(0, 0, 850, 1100), Nothing)
                              onpage.Invoke(p.Document, {e})
                              pages += 1
                          Loop While e.HasMorePages And pages < 10
                      End Using
                  End Sub)
        Assert.Equal(3, pages)
    End Sub

End Class
