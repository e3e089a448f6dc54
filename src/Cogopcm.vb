Imports Project1.cogocomm.comm

''' <summary>
''' Batch driver: runs one input file record by record, dispatching on the command code idito, and
''' writes the report to mout.
''' </summary>
Module Cogopcm

    Public Sub mainbatch(ByVal args() As String)
        '
        'mainbatch:  this sub is the entry point for running from the command line.
        '
        'arguments are:
        '  cogowin4 infilename.in outfilename.txt printfilename
        '
        'where
        ' cogowin4 is this program
        ' .in is the input data file
        ' .txt is the output file
        ' printname is the data inserted at the top of the .txt file
        '
        'printname is optional, if not supplied infilename will be used
        '.txt is optional, if not supplied the user must choose it from a dialog box.
        '.in is optional, if not supplied the user must choose it from a dialog box.
        '
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer
        Dim inputfilename As String = ""
        Dim outfilename As String = ""
        Dim printfilename As String = ""
        '
        autoplotflag = -99
        ' Any argument equal to exactly "/a" turns on quiet mode wherever it appears. The other
        ' arguments fill input, output and print name in that order, and any beyond the third are
        ' ignored.
        n = args.Length
        For i = 0 To n - 1
            '
            'allow /a to get intercepted here so we can drop into quiet mode before doing anything
            '
            If args(i) = "/a" Then
                ' An autoplotflag of -99 means autoplot is off, and 5 means quiet mode. cogomain
                ' opens cogoauto.txt before reading any records when it is 5.
                autoplotflag = 5
            Else
                If inputfilename = "" Then
                    inputfilename = args(i)
                ElseIf outfilename = "" Then
                    outfilename = args(i)
                ElseIf printfilename = "" Then
                    printfilename = args(i)
                End If
            End If
        Next i

        'Input file name is the second argument on entry otherwise prompt for one with a dialog box.
        If inputfilename = "" Then
            Dim dialog As OpenFileDialog = New OpenFileDialog
            dialog.Title = "Please select the input file"
            dialog.Filter = "COGO Files (*.in)|*.in|All Files (*.*)|*.*"
            ' Cancelling either dialog ends the program before any file is opened.
            If dialog.ShowDialog() = DialogResult.OK Then
                inputfilename = dialog.FileName
            Else
                End
            End If
        End If

        'Output file name is the third argument on entry otherwise prompt for one with a dialog box.
        If outfilename = "" Then
            outfilename = Application.ExecutablePath
            j = InStrRev(outfilename, "\")
            If j > 0 Then outfilename = Left(outfilename, j) & "cogooutput.txt"
            '
            '	allow them to select a file for output
            Dim dialog As New OpenFileDialog
            ' Lets a file that does not exist yet be picked for output.
            dialog.CheckFileExists = False
            dialog.Title = "Please select the output file"
            If dialog.ShowDialog = DialogResult.OK Then
                outfilename = dialog.FileName
            Else
                End
            End If
        End If
        ' 
        ' print file argument is the text at the top of the output file.  Default to input filename.
        If printfilename = "" Then printfilename = inputfilename
        '
        ' now call the cogoMain sub to run the input file
        '
        cogomain(inputfilename, outfilename, printfilename)
        '
    End Sub
    '
    '*****   principal control program module
    Sub cogomain(ByVal infilename As String, ByVal outfilename As String, ByVal printfilename As String)
        '
        Dim X As Double
        Dim Y As Double
        Dim InREC1 As String
        Dim PLP1 As Integer
        Dim PLP2 As Integer
        Dim fileinfo As IO.FileInfo = New System.IO.FileInfo(infilename)
        '
        datapath = fileinfo.Directory.FullName & "\"
        savefilename = infilename
        Dim nerrors As Integer = 0
        '
        ' open the output file
        '
        iditox = 0
        idito = 5
        tarea = 0.0R
        ierrsw = 0
        iplot = 0
        idump = 0
        micro = 0
        nwarn = 0
        numdecimals = 4
        ifirstvmio = 0
        ifirstautop2 = 0
        metric = 0
        e2m = 0
        ' SOUTH lasts to NORTH or the end of its job, not into the next job run in the window.
        south = 0
        plotno = 0

        ' The output is opened first so that a missing input file can still be reported in it.
        Try
            mout = FreeFile()
            FileOpen(mout, outfilename, OpenMode.Output, OpenAccess.Write)
        Catch
            MsgBox("error in opening " & outfilename)
            End
        End Try
        Try
            mrdr = FreeFile()
            FileOpen(mrdr, infilename, OpenMode.Input, OpenAccess.Read)
        Catch
            MsgBox("error in opening " & infilename)
            PrintLine(mout, "* ERROR * - File " & infilename & " not found")
            FileClose(mout)
            End
        End Try
        '
        ' start adding the standard things to the top of the output file....
        '
        PrintLine(mout, " COGOWIN4 " & IWHEN & "  Sample State Highway Agency")
        PrintLine(mout, "  Date: " & DateString & "   Time: " & TimeString & "  " & printfilename)
        PrintLine(mout, "")
        '
        ' clean up some more variables?
        cleer()
        '
        If autoplotflag = 5 Then
            ' If cogoauto.txt cannot be opened, both open files are closed and the run ends.
            InREC1 = datapath & "cogoauto.txt"
            ' open quiet output file if loaded with a /A
            Try
                file4 = FreeFile()
                FileOpen(file4, InREC1, OpenMode.Output, OpenAccess.Write)
            Catch
                MsgBox("error in opening " & InREC1)
                FileClose(mrdr)
                FileClose(mout)
                End
            End Try
        End If
        ' 
        '
        ' this is the main command decoder loop....
        '
        Do While Not EOF(mrdr)
            '
            If iditox = 0 Or idito <> 5 Then PrintLine(mout, "")
            iditox = idito
            '
            If ierrsw = 1 Then nerrors = nerrors + 1
            '
            If ierrsw = 1 And idito > 77 Then idito = 2
            '
            inrec = LineInput(mrdr)
            '
            'check for something besides spaces
            If Len(inrec) = 0 Then
                'if blank line, tag in a dummy space to make sure the main if block is executed below
                inrec = " "
            Else
                '
                ' use the trimmed record except in the cases below
                INREC1 = Trim(inrec)
                ' Records starting with a digit or with a blank second character keep their
                ' leading spaces. For example, " 12 100.0 200.0" trims to "12 ...", so the
                ' untrimmed line is kept.
                If Left(INREC1, 1) Like "#" Then
                    'a record starting with a digit is kept as read
                ElseIf (Mid(INREC1, 2, 1) = " ") Then
                    'a record with a blank second character is kept as read
                Else
                    inrec = INREC1
                End If
            End If
            '
            If iditox = 5 Then
                'print out a record separator whenever we are NOT reading in a list of points
                Select Case Left(inrec, 1)
                    Case "0" To "9", "s", "S"
                        'if on a real line, don't do anything
                    Case " "
                        'blank lines don't get a record separator
                    Case Else
                        'print the record separator
                        PrintLine(mout, "")
                End Select
            End If
            '
            ierrsw = 0
            delimiterflag = 0
            ' Echoed before tabs and case are changed, so the report shows the record as it was
            ' read.
            PrintLine(mout, " " & inrec)
            '
            'translate all tabs to spaces
            inrec = Replace(inrec, vbTab, " ")
            '
            'translate to upper case
            inrec = UCase(inrec)

            '
            '**************
            check()
            ' check input record.  If all is ok, then decode
            If ierrsw Then GoTo LOOP1
            ' micro stays on for the rest of the run, and file8 gets its END line at the end.
            ' Codes 71 and 72 are not decoded.
            If idito = 71 Then micro = 1
            If idito > 4 And idito <> 71 And idito <> 72 Then decode()
            '
            ' if no errors occurred with the decode(), then process the record
            ' Processing is either formatting output data or calling one of the branches of the giant
            ' If statement here that dispatches all the calls to cogocomm.
            '
            If ierrsw Then GoTo LOOP1
            ' delimiterflag is reset for every record, so delim() runs only when this record set
            ' it.
            If delimiterflag Then delim()
            '
            Select Case idito
                '
                Case 2
                    '
                    ' for commented lines in the input, save the line with a comment tag if we are in MICROSTATION
                    '
                    ' save for MICROSTATION
                    '
                    If micro = 1 Then PrintLine(file8, ";" & inrec)
                Case 3
                    'quit case for "OUT" or "FIN"
                    ' flush autoplot array if not already done before ending
                    If autoplotflag <> -99 Then autop3()
                    autoplotflag = -99
                    cleer()
                Case 4
                    ' Leaves the loop at once; any records after this one are never read.
                    GoTo LOOP2

                    '
                Case 5, 6
                    ' store coordinates of point data (or Microstation point data)
                    '
                    PLP1 = CInt(data(1))
                    Y = convert(data(2))
                    X = convert(data(3))
                    store(PLP1, Y, X)
                    If ierrsw = 0 And e2m <> 0 Then printp(PLP1)
                    ' collect data for autoplot
                    If ierrsw = 0 Then
                        If autoplotflag >= 0 Then autop1("PLP", PLP1, 0, 0)
                    End If
                    '
                Case 7
                    'clear all storage
                    cleer()
                Case 8
                    'dump storage
                    dump()
                    ' idump tells the end-of-job code to close file7.
                    If data(3) = 1 Then idump = 1
                Case 9
                    ' Store pt 1 in pt 2 initially without error check
                    PLP1 = CInt(data(1))
                    PLP2 = CInt(data(2))
                    recall(PLP1, Y, X)
                    ' recall sets ierrsw when point PLP1 has no stored value, and then nothing is
                    ' stored or printed.
                    If ierrsw = 0 Then store(PLP2, Y, X)
                    If ierrsw = 0 Then printp(PLP2)
                Case 10
                    '
                    ' calculate distance and azimuth between two points
                    PLP1 = CInt(data(1))
                    PLP2 = CInt(data(2))
                    distaz(PLP1, PLP2, Y, X)
                    If ierrsw = 0 Then
                        PrintLine(mout, "   From pt. " & ifmt(PLP1, 5) & " to pt. " & _
                            ifmt(PLP2, 5) & "   Dist=" & xfmt(Y, 14, 4))
                    End If
                Case 78
                    ' The file is reopened only when autoplot is off or in quiet mode. In quiet
                    ' mode cogoauto.txt is closed and opened again for output, which empties it.
                    If autoplotflag = -99 Or autoplotflag = 5 Then
                        InREC1 = datapath & "cogoauto.txt"
                        ' this option specified IN file for autoplot
                        If autoplotflag = 5 Then FileClose(file4)
                        file4 = FreeFile()
                        FileOpen(file4, InREC1, OpenMode.Output, OpenAccess.Write)
                    End If
                    autoplotflag = CInt(data(1))
                Case 99
                    'set precision of output
                    numdecimals = CInt(data(1))
                Case Else
                    '
                    ' get here only if no errors from CHECK or DECODE
                    ' this part of the big If statement works out what cogo code the line is pointing to and does the
                    'command calls needed to perform the actual calculations.
                    If idito >= 11 And idito <= 32 Then call1()
                    If idito >= 33 And idito <= 52 Then call2()
                    If idito >= 53 And idito <= 61 Then call3()
                    If idito >= 62 And idito <= 77 Then call4()
                    If idito >= 79 And idito <= 98 Then call5()
            End Select
LOOP1:
        Loop
LOOP2:		' bailed out of loop when finding an END card
        ' The loop counts a record's error when it reads the next one, so the last is counted here.
        If ierrsw = 1 Then nerrors = nerrors + 1
        '
        ' take care of the file cleanup chores, plots, autoplot and other closings
        '
        If autoplotflag <> -99 Then autop3()
        ' Code 999 completes the plot started by earlier plot commands.
        If iplot Then plot(0, 0, 999)
        PrintLine(mout, "")
        PrintLine(mout, "")
        PrintLine(mout, " End of COGO job.     Date: " & DateString & _
            "     Time: " & TimeString)
        PrintLine(mout, "         Number of errors = " & nerrors)
        If nwarn > 0 Then PrintLine(mout, "         Number of warnings = " & nwarn)
        If idump = 1 Then FileClose(file7)
        If micro = 1 Then
            PrintLine(file8, " END")
            FileClose(file8)
            ' MIC opens the .ucm file again only when file8 is 0.
            file8 = 0
        End If
        ' A nonzero ifirstvmio means file9 was opened.
        If ifirstvmio <> 0 Then FileClose(file9)
        FileClose(mout)
        FileClose(mrdr)
    End Sub
    '
End Module
