' Prints the file named by COGOWIN.TempFileName through a print preview dialog. print_input builds
' a new document and shows the preview. Each PrintPage call then draws up to 50 lines, keeping the
' file open between pages. numlines counts the lines read, and a nonzero value means the file is
' still open.
Imports System.Drawing

Friend Module printit
    Private WithEvents my_printdocument As Printing.PrintDocument
    Dim myfont As Font = New Font("Courier New", 12, FontStyle.Regular)
    Dim pagefact As Double = 100  ' in hundredths of inches
    Dim numlines As Integer = 0
    Dim printpreviewdialog1 As PrintPreviewDialog
    Dim filenum As Integer
    Public Sub print_input()
        numlines = 0
        my_printdocument = New Printing.PrintDocument()
        printpreviewdialog1 = New PrintPreviewDialog()

        printpreviewdialog1.Document = my_printdocument
        printpreviewdialog1.ShowDialog()
    End Sub

    ''' <summary>
    ''' A print or preview that stopped before its last page left the file open part way: the next
    ''' one starts from the top.
    ''' </summary>
    Private Sub my_printdocument_beginprint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles my_printdocument.BeginPrint
        If numlines <> 0 Then FileClose(filenum)
        numlines = 0
    End Sub

    Private Sub my_printdocument_printpage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles my_printdocument.PrintPage
        ' With pagefact at 100, both values are 50 hundredths of an inch, which gives a half-inch
        ' left and top margin.
        Dim indent As Double = 0.5 * pagefact
        Dim nexty As Double = 0.5 * pagefact
        Dim stext As String
        Dim ndone As Integer = 0

        ' The file is opened only on the first page, when no lines have been read yet.
        If numlines = 0 Then
            filenum = FreeFile()
            FileOpen(filenum, COGOWIN.TempFileName, OpenMode.Input, OpenAccess.Read)
        End If

        ' Stops at end of file or after 50 lines, whichever comes first.
        Do While Not EOF(filenum) And ndone < 50
            numlines = numlines + 1
            ndone = ndone + 1
            stext = LineInput(filenum)

            e.Graphics.DrawString(stext, myfont, Brushes.Black, indent, nexty)
            nexty = nexty + myfont.GetHeight
        Loop

        ' Closing the file and resetting numlines lets the next print reopen it. An empty file
        ' still yields one blank page.
        If EOF(filenum) Then
            FileClose(filenum)
            e.HasMorePages = False
            numlines = 0
        Else
            ' The file stays open, so the next PrintPage call continues from the next unread line.
            e.HasMorePages = True
        End If
    End Sub
End Module
