Module cogopch
    Const IFLUSH = 0
    Const IASIS = 1
    Const NOSPAC = 2

    Private xcurr, ycurr As Double
    Private ixcurr, iycurr As Integer
    Private lascmd As Integer
    Private wd, ht As Double

    Public Sub buff(ByVal streng As String, ByVal icode As Integer)
        ' icode=0 to flush
        ' icode=1 strips leading/trailing blanks  (normal calling mode)
        ' icode=2 strips ALL blanks
        Static ichleft As Integer = 0
        Static savebuff As String = ""
        Dim ls As Integer

        ' The passed string is ignored when flushing, and nothing is written if the buffer is
        ' empty.
        If icode = IFLUSH Then               ' icode 0 to flush buffer to file
            If ichleft > 0 Then PrintLine(comm.file3, savebuff)
            ichleft = 0
            savebuff = ""
            Exit Sub
        End If

        If icode = NOSPAC Then streng = Replace(streng, " ", "")
        ls = Len(streng)

        ' A piece is never split across lines. A single piece longer than 80 characters becomes
        ' one over-long line.
        If ichleft + ls > 80 Then    ' line size is limited to 80 bytes
            PrintLine(comm.file3, savebuff)
            savebuff = ""
            ichleft = 0
        End If
        savebuff = savebuff + streng
        ichleft = ichleft + ls
    End Sub

    Public Sub newpen(ByVal ipen As Integer)
        Dim work As String

        work = " SP" & CStr(ipen)
        buff(work, IASIS)
        lascmd = 0

    End Sub

    Public Sub number(ByVal x As Double, ByVal y As Double, ByVal height As Double, ByVal fpn As Double, ByVal angle As Double, ByVal ndec As Integer)
        Dim ls As Integer
        Dim fix As String
        Dim ik As Integer = ndec

        ' A negative decimal count is treated as 0.
        If (ik < 0) Then ik = 0
        ' No digit grouping, so a value can add no comma. Leading zeros are dropped, so 0.25 with
        ' 2 decimals prints ".25".
        fix = FormatNumber(fpn, ik, TriState.False, TriState.False, TriState.False)
        ls = Len(fix)
        symbol(x, y, height, fix, 0, angle, ls)
        Exit Sub
    End Sub

    Public Sub plot(ByVal zx As Double, ByVal zy As Double, ByVal ipen As Integer)
        Dim work As String
        Dim mpen As Integer
        Static lastpen As Integer = 0
        Dim x, y As Double
        Dim ix, iy As Integer
        Dim jx, jy As Integer

        x = zx
        y = zy

        ' lastpen is 0 on the first call and after a shutdown, so the tracked position restarts at
        ' the origin.
        If lastpen = 0 Then   ' first plot command ???
            ixcurr = 0
            iycurr = 0
            xcurr = 0.0
            ycurr = 0.0
            lascmd = 0  ' set to zero at first call ... tells next dude to use abs. cordinates
        End If

        mpen = Math.Abs(ipen)
        If mpen = 999 Then mpen = 3  ' 999 means to shut hp file down after using PU
        If (mpen <> lastpen) Then    ' change pen status (up or down) during move ?

            If (mpen = 2) Then buff(" PD", IASIS)
            If (mpen = 3) Then buff(" PU", IASIS)

            lastpen = mpen
            lascmd = 0         ' if pen status just changed then use abs. instead of rel.
        End If

        ' PA or PR is written only on the move right after a reset of lascmd. Any code that moves
        ' the pen outside plot must set lascmd to 0, or the next coordinates go out relative to a
        ' stale point.
        If lascmd = 0 Then buff(" PA", IASIS)  ' If last command wasn't move ABSOLUTE, say move ABSOLUTE

        If lascmd = 1 Then buff(" PR", IASIS)  ' If last command was move RELATIVE.  say move RELATIVE

        ix = iunits(x)                         ' do units conversion
        iy = iunits(y)

        If lascmd = 0 Then                     ' if move ABSOLUTE do not take difference
            jx = ix
            jy = iy
        Else                                   ' if move RELATIVE take difference and execute
            jx = ix - ixcurr
            jy = iy - iycurr
        End If


        xcurr = x
        ycurr = y
        ixcurr = ix
        iycurr = iy
        ' lascmd steps 0 (send PA), 1 (send PR), then stays at 2, where no command is sent and
        ' coordinates keep going out as differences from the last point.
        If (lascmd < 2) Then lascmd = lascmd + 1   ' flag from 0 to 1 after first call
        ' future coordinate calls become sensitive to RELATIVE/ABSOLUTE plot status
        work = CStr(jx) + "," + CStr(jy)
        buff(work, IASIS)
        buff(" ", 1)

        ' A negative pen ends the plot but leaves the file open with the plotter re-initialised.
        ' 999 also closes the file.
        If ipen < 0 Or ipen = 999 Then    'neg. pen number shuts down plot and closes file
            lastpen = 0
            buff(" PU ", IASIS)
            buff(" ", IFLUSH)
            buff(Chr(27) + "%0A" + Chr(27) + "E", IASIS)
            buff(" ", IFLUSH)
            If (ipen <> 999) Then
                buff(Chr(27) + "E" + Chr(27) + "%0B" + "IN", IASIS)
            End If
            buff(" ", IFLUSH)
            If (ipen = 999) Then FileClose(comm.file3)
        End If

        Exit Sub
    End Sub

    Public Sub plots(ByVal x As Double, ByVal y As Double, ByVal lunit As Integer)
        Dim work As String
        Dim plotfile As String = comm.datapath & "cogoplt.hpgl"

        comm.file3 = FreeFile()
        ' Output mode replaces any earlier plot file.
        FileOpen(comm.file3, plotfile, OpenMode.Output, OpenAccess.Write, OpenShare.Default, -1)

        ' ESC E resets the plotter, ESC %0B enters HP-GL/2, and IN initialises it.
        buff(Chr(27) + "E" + Chr(27) + "%0B" + "IN", IASIS)
        buff(" ", IFLUSH)

        wd = x
        ht = y

        Exit Sub
    End Sub

    Public Sub symbol(ByVal x As Double, ByVal y As Double, ByVal height As Double, ByVal lable As String, ByVal inteq As Integer, ByVal zangle As Double, ByVal mchars As Integer)
        'rev 7/18/06............set the correct size factor
        Dim angle As Double
        Dim n As Integer
        Dim sinea, cosine, angconv As Double
        Dim symwid, symht, lenth, x_factor, y_factor As Double
        Dim work As String

        angle = zangle                   ' this change was made for equivalence problem
        n = mchars
        If n = 0 Then n = Len(lable)     ' REV 88.xxx takes care of variable length lables

        lascmd = 0                       ' sets move to absolute (assume PA after symbol)
        ' A negative count draws a centred marker instead of text.
        If n < 0 Then
            centered_symbol(x, y, height, inteq, zangle, mchars)
            Exit Sub
        End If

        plot(x, y, 3)                    ' move the pen to new location (and PEN UP)
        ' LB moves the pen, so the next move must be absolute.
        lascmd = 0

        buff(" ", IASIS)
        buff(" ", IFLUSH)

        ' Height in inches times 2.54 gives the SI size in centimetres.
        symht = height * 2.54            ' symht in cm.
        symwid = symht * 0.66666666      ' weird correction for stretchedout plots

        work = "SI" + FormatNumber(symwid, 3, TriState.False, TriState.False, TriState.False) + "," + FormatNumber(symht, 3, TriState.False, TriState.False, TriState.False)
        buff(work, IASIS)

        angconv = angle * (Math.PI / 180)   ' angle  in radians
        cosine = Math.Cos(angconv)
        sinea = Math.Sin(angconv)
        ' Snapping near-zero values makes 90 degrees give exactly 0,1 rather than a tiny run.
        If Math.Abs(cosine) < 0.001 Then cosine = 0
        If Math.Abs(sinea) < 0.001 Then sinea = 0
        work = "DI" + FormatNumber(cosine, 3, TriState.False, TriState.False, TriState.False) + "," + FormatNumber(sinea, 3, TriState.False, TriState.False, TriState.False)
        buff(work, IASIS)
        buff(" ", IFLUSH)

        work = "LB" + lable + Chr(3)     ' chr(3) is end of text
        buff(work, IASIS)

        lenth = n * height                   ' lenth is the label length in inches, as xcurr is
        xcurr = xcurr + lenth * cosine       ' so code would run in either scale
        ycurr = ycurr + lenth * sinea

        Exit Sub
    End Sub


    Public Sub centered_symbol(ByVal x As Double, ByVal y As Double, ByVal height As Double, ByVal inteq As Integer, ByVal angle As Double, ByVal mchars As Integer)
        Static axx() As Double = {0.0, -135.0, -90.0, -45.0, 180.0, 0.0, 0.0, 135.0, 90.0, 45.0}
        Static axy() As Double = {0.0, 0.707, 0.5, 0.707, 0.5, 0.0, 0.5, 0.707, 0.5, 0.707}
        Static ijk(,) As Integer = {{8, 7, 1, 3, 9, 8}, {8, 7, 1, 3, 9, 8}, _
                        {8, 1, 3, 8, 0, 0}, {-8, 2, -4, 6, 0, 0}, _
                        {-7, 3, -1, 9, 0, 0}, {8, 4, 2, 6, 8, 0}, _
                        {-2, 8, 4, 6, 8, 0}, {-1, 9, 7, 3, 0, 0}, {-7, 9, 1, 3, -4, 6}, _
                        {7, -2, 5, 9, 0, 0}, {9, 7, 1, 3, 9, 0}, {-1, 3, -1, 9, -4, 6}, _
                        {7, 9, 1, 3, 5, 0}, {-8, 2, 0, 0, 0, 0}}

        Dim i, maxi, ipen, kode, i1, i2, k As Integer
        Dim work, arangle, flx, fly, xpl, ypl As Double

        maxi = 3
        ' -2 draws a line from the current point to the centre instead of moving there.
        If mchars = -2 Then maxi = 2

        plot(x, y, maxi)
        ' inteq is 1-based and picks one of the 14 rows of ijk.
        i = inteq - 1
        For k = 0 To 5
            ipen = 2
            kode = ijk(i, k)
            If kode <> 0 Then
                ' Codes index axx (direction offset) and axy (radius factor). 0 is skipped, and a
                ' negative code moves with the pen up. Code 9 gives 0.707 × height at 45 degrees,
                ' a corner 0.5 × height out on each axis.
                If kode < 0 Then ipen = 3
                kode = Math.Abs(kode)
                work = angle + axx(kode)
                arangle = work * (Math.PI / 180.0)
                flx = axy(kode)
                xpl = flx * height * Math.Cos(arangle)
                ypl = flx * height * Math.Sin(arangle)
                plot(x + xpl, y + ypl, ipen)
            End If
        Next

        plot(x, y, 3)

        Exit Sub
    End Sub


    Public Sub where(ByRef x As Double, ByRef y As Double, ByRef factor As Double)
        x = xcurr
        y = ycurr
        factor = 1.0

        Exit Sub
    End Sub


    Public Sub arc1(ByVal xs As Double, ByVal ys As Double, ByVal ast As Double, ByVal r As Double, ByVal delta As Double)
        Dim xctr, yctr, xpl, ypl As Double
        Dim ixx, iyy As Integer
        Dim work As String

        ' The centre lies r back from the start point along angle ast.
        xctr = xs - r * Math.Cos(ast * DEG2RAD)
        yctr = ys - r * Math.Sin(ast * DEG2RAD)

        plot(xs, ys, 3)    'rev 11/10/00 was -3
        buff(" PD", IASIS)  'pen down to draw the arc

        ixx = iunits(xctr)
        iyy = iunits(yctr)

        ' The raw PD bypasses lastpen, so the PU here lifts the pen, as in arc2.
        work = " AA" + ifmt(ixx, 6) + "," + ifmt(iyy, 6) + "," + _
            xfmt(delta, 6, 1) + " PU"
        buff(work, IASIS)

        ' The pen is left at the arc end, so the tracked position is set there and re-sent as an
        ' absolute move.
        xcurr = xctr + r * Math.Cos((ast + delta) * DEG2RAD)
        ycurr = yctr + r * Math.Sin((ast + delta) * DEG2RAD)

        lascmd = 0
        plot(xcurr, ycurr, 3)
        lascmd = 0
        Exit Sub
    End Sub

    Public Sub arc2(ByVal xc As Double, ByVal yc As Double, ByVal ast As Double, ByVal r As Double, ByVal delta As Double)
        Dim xstart, ystart, xpl, ypl As Double
        Dim ixx, iyy As Integer
        Dim work As String

        xstart = xc + r * Math.Cos(ast * DEG2RAD)
        ystart = yc + r * Math.Sin(ast * DEG2RAD)
        plot(xstart, ystart, 3)

        buff(" PD", IASIS)  'pen down to draw the arc

        ixx = iunits(xc)
        iyy = iunits(yc)

        ' The raw PD bypasses lastpen, so plot still believes the pen is up and would not send PU
        ' itself. The PU here lifts it.
        work = " AA" + ifmt(ixx, 6) + "," + ifmt(iyy, 6) + "," + _
            xfmt(delta, 6, 1) + " PU"
        buff(work, IASIS)

        xcurr = xc + r * Math.Cos((ast + delta) * DEG2RAD)
        ycurr = yc + r * Math.Sin((ast + delta) * DEG2RAD)

        lascmd = 0
        plot(xcurr, ycurr, 3)
        lascmd = 0

        Exit Sub
    End Sub

    Public Function iunits(ByVal x As Double) As Integer
        Dim work As Double

        ' Plotter units are 1016 per inch, and CInt rounds to the nearest one. Values beyond about
        ' 2.1 million units overflow Integer.
        work = x * 1016.0
        iunits = CInt(work)
        Exit Function
    End Function

End Module
