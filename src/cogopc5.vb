''' <summary>
''' Turns plotting commands into pen-plotter output. call5 dispatches on comm.idito to commands that
''' set a scale (given, or fitted to points) or that draw lines, arcs, curves and labels between
''' stored points. The drawing paths pass point numbers through plot2 and pcoord, which map ground
''' coordinates to page inches using the origin, scale and reference azimuth held in COM5. plot2
''' leaves COM5.onpageflag at 2 or 3 so that the next move either draws or lifts the pen. A scale
''' command must come first, because call5 rejects codes above 80 while comm.iplot is 0. While
''' comm.autoplotflag is not negative, drawing commands are only written to comm.file4 and their
''' points widen the module's extents; autop3 later fits a scale to those extents and replays the
''' file through call5.
''' </summary>
Module cogopc5
    ''' <summary>
    ''' Default letter height in page inches; pa2 and pl2 cap the heights they derive at this value,
    ''' and lab uses it when the given height is zero or negative.
    ''' </summary>
    Private Const STDLETTERHT As Double = 0.1
    ''' <summary>
    ''' Ground extents gathered by autop2 while commands are recorded; they start at ±1.0E+30, which
    ''' autop2 and autop3 test to tell whether any point was seen.
    ''' </summary>
    Private xmaxap, ymaxap, xminap, yminap As Double
    ''' <summary>
    ''' Plot state shared between commands: the ground origin, scale and reference azimuth that
    ''' pcoord uses, the page limits in inches, and the pen status.
    ''' </summary>
    Public Class COM5
        ''' <summary>
        ''' Command code for which pcoord last logged a point; call5 clears it so the first positive
        ''' point of each command is logged.
        ''' </summary>
        Public Shared jplot As Integer
        ''' <summary>
        ''' 2 after plot2 leaves the pen on an on-page point, 3 otherwise; callers reuse it as the
        ''' next pen code (2 draws, 3 moves pen-up), so a line is drawn only from an on-page point.
        ''' </summary>
        Public Shared onpageflag As Integer
        Public Shared yorig As Double
        Public Shared xorig As Double
        ''' <summary>
        ''' Ground units per page inch; pcoord divides ground distances by it.
        ''' </summary>
        Public Shared xscale As Double
        ''' <summary>
        ''' Azimuth in radians along which the page's horizontal axis points; π/2 gives pcoord its
        ''' unrotated direct path.
        ''' </summary>
        Public Shared refaz As Double
        ''' <summary>
        ''' Page limits in inches with a 0.5 margin, set by scl and ascale and tested by pcoord,
        ''' plot2 and the label code.
        ''' </summary>
        Public Shared ymaxp As Double
        Public Shared xmaxp As Double
        Public Shared yminp As Double
        Public Shared xminp As Double
        Public Shared ht As Double
        Public Shared wd As Double
        ''' <summary>
        ''' Largest ground coordinates, used only while ascale fits a scale.
        ''' </summary>
        Public Shared xmax As Double
        Public Shared ymax As Double
    End Class
    Public Sub call5()
        Dim ipoi As Integer
        ' While auto-plot recording is on, drawing commands are not plotted: the card is copied to
        ' comm.file4 for autop3 to replay, and only data(1) and data(2) widen the extents through
        ' autop2.
        If comm.autoplotflag >= 0 And comm.idito > 80 Then
            PrintLine(comm.file4, comm.inrec)
            ipoi = comm.data(1)
            autop2(ipoi)
            ipoi = comm.data(2)
            autop2(ipoi)
            Return
        End If
        ' Drawing needs the origin and scale from command 79 or 80, which leave comm.iplot
        ' nonzero.
        If comm.idito > 80 And comm.iplot = 0 Then
            PrintLine(comm.mout, "   ** ERROR ** Plot not initialized by SCALE command")
            comm.ierrsw = 1
            Return
        End If
        ' Clearing jplot makes pcoord log this command's first point even if the previous command
        ' logged the same point.
        COM5.jplot = 0
        Select Case comm.idito
            Case 79
                ascale(0, 0, 0, 0)
            Case 80
                scl()
            Case 81
                plt()
            Case 82
                plt()
            Case 83
                Dim j, k, m As Integer
                j = comm.data(1)
                k = comm.data(2)
                m = comm.data(3)
                comm.iplot = comm.idito
                ' data(1) is the start, data(2) the end and data(3) the signed center, which
                ' pcircl expects second.
                pcircl(j, m, k)
            Case 84
                pla()
            Case 85
                plt()
            Case 86
                pl2()
            Case 87
                pa2()
            Case 88
                lab()
            Case 89
                lab()
            Case 90
                pen()
        End Select
        ' Keeping the last command code lets ascale see whether it follows another auto-scale
        ' command.
        comm.iplot = comm.idito
    End Sub
    Public Sub lab()
        Dim ipo, j As Integer
        Dim x, y, rht As Double
        Dim azi, az, deg, pang, xmin, xsec As Double
        ' Code 89 takes a page position in inches and an angle in degrees; code 88 takes a point
        ' number and a quadrant bearing, which is turned into an azimuth and then into a page
        ' angle by pangle.
        If comm.idito = 89 Then
            ipo = 0
            x = comm.data(1)
            y = comm.data(2)
            rht = comm.data(3)
            pang = comm.data(4)
        Else
            ipo = comm.data(1)
            rht = comm.data(2)
            j = comm.data(3)
            deg = comm.data(4)
            xmin = comm.data(5)
            xsec = comm.data(6)
            radian(deg, xmin, xsec, azi)
            brtoaz(j, azi)
            If comm.ierrsw <> 0 Then
                Return
            End If
            pang = pangle(azi)
        End If
        ' The label text is the next card on comm.mrdr, so a label command consumes two input
        ' lines.
        If EOF(comm.mrdr) Then
            PrintLine(comm.mout, "   ** ERROR ** Missing card following label")
            Return
        End If
        Dim ss As String
        Dim xk, xj, yj, bh As Double
        ss = LineInput(comm.mrdr)
        PrintLine(comm.mout, " " & ss)
        ss = RTrim(ss)
        ' The height is limited to 0.5 in, and zero or negative falls back to the standard height.
        If rht > 0.5 Then
            rht = 0.5
        End If
        If rht <= 0 Then
            rht = STDLETTERHT
        End If
        If comm.idito = 88 Then
            ' pcoord returns page y first, so from here x holds page y and y holds page x; for
            ' code 89 data(1) is therefore a page y. The bounds tests and the symbol call below
            ' use them in that swapped sense.
            pcoord(ipo, x, y)
        End If
        If comm.ierrsw <> 0 Then
            Return
        End If
        If x < COM5.yminp Then GoTo eub
        j = Len(ss)
        ' Estimates the far end of the text from its length on the page. pang is in degrees. The
        ' label is rejected unless both ends are on the page.
        xk = j * rht
        ' For example, 12 characters at height 0.1 give xk = 1.2 in; at pang 0 the far end lies
        ' 1.2 in further along page x (yj), and at 90 it lies 1.2 in further along page y (xj).
        xj = x + xk * Math.Sin(pang * (Math.PI / 180))
        yj = y + xk * Math.Cos(pang * (Math.PI / 180))
        If xj < COM5.yminp Or xj > COM5.ymaxp Then GoTo eub
        If yj < COM5.xminp Or yj > COM5.xmaxp Then GoTo eub
        symbol(y, x, rht, ss, 0, pang, j)
        ' symbol moved the pen, so the next drawing must start pen-up.
        COM5.onpageflag = 3
        Return
eub:
        PrintLine(comm.mout, "   ** ERROR ** Part or all of the label is off the page")
        comm.ierrsw = 1
    End Sub
    ''' <summary>
    ''' Converts an azimuth in radians to a page angle in degrees, counterclockwise from the page's
    ''' horizontal axis. With refaz π/2, azimuth 0 gives 90 and azimuth π gives -90 + 360 = 270.
    ''' </summary>
    Public Function pangle(ByVal azim As Double) As Double
        Dim aa As Double
        aa = (COM5.refaz - azim) * (180 / Math.PI)
        Return dmod(aa + 360, 360)
    End Function
    ''' <summary>
    ''' For each curve number in data, recalc fills comc. The code then draws the line
    ''' comc.nb–comc.npi–comc.npt, a tick and a station label at comc.npc, the arc, and a tick and a
    ''' label at comc.npt.
    ''' </summary>
    Public Sub pa2()
        Dim i, k, ipoi, ipt, jpt As Integer
        Dim h, x, y, angp, anga As Double
        Dim ht, darc, reado As Double
        Dim sta As String
        ht = 0
        darc = 0
        reado = 0
        ' The list ends at the first zero.
        For i = 1 To MDAT
            ipt = comm.data(i)
            If ipt = 0 Then
                Return
            End If
            recalc(ipt)
            If comm.ierrsw <> 0 Then
                Return
            End If
            plot2(comc.nb, 3, 0, 0, 0)
            plot2(comc.npi, 2, 0, 0, 0)
            ' Each further piece is drawn only while the previous end was on the page.
            If COM5.onpageflag <> 2 Then GoTo sub1
            plot2(comc.npt, 2, 0, 0, 0)
            If comm.ierrsw <> 0 Then
                Return
            End If
            If COM5.onpageflag <> 2 Then GoTo sub1
            ' Label height in inches is about one eleventh of the radius on the page, capped at
            ' 0.1, and labels are skipped below 0.05. For example, r 500 at scale 50 gives 0.909,
            ' capped to 0.1; r 50 at scale 100 gives 0.045, so no labels.
            ht = 0.0909 * comc.r / COM5.xscale
            If ht > STDLETTERHT Then
                ht = STDLETTERHT
            End If
            If ht < 0.05 Then GoTo sub1
            ' darc is the letter height in ground units; the tick is 11 heights long, which is
            ' about the radius when the height is not capped.
            darc = ht * COM5.xscale
            reado = darc * 11
            anga = comc.apc + Math.PI
            findpt(comc.npc, IWK1, reado, anga)
            plot2(comc.npc, 3, 0, 0, 0)
            plot2(IWK1, 2, 0, 0, 0)
            If COM5.onpageflag <> 2 Then GoTo sub1
            ' The text starts half a letter height to one side of the tick's base.
            findpt(comc.npc, IWK1, 0.5 * darc, anga - Math.PI / 2)
            pcoord(IWK1, y, x)
            If y < COM5.yminp Then GoTo sub1
            sta = plus(comc.stapc)
            angp = pangle(anga)
            ' Page angles above 90 up to 270 would read upside down, so the text is turned 180°
            ' and started from the tick's far end on the other side, which keeps it along the
            ' tick.
            If angp > 90 And angp <= 270 Then
                angp = dmod(angp + 180, 360)
                findpt(comc.npc, IWK2, darc * 11, anga)
                findpt(IWK2, IWK1, 0.5 * darc, anga + Math.PI / 2)
                pcoord(IWK1, y, x)
            End If
            symbol(x, y, ht, sta, 0, angp, 12)
sub1:
            ' comc.nc carries the sign of comc.xsign, which tells pcircl which way to turn.
            k = comc.nc * CInt(comc.xsign)
            pcircl(comc.npc, k, comc.npt)
            ' The tick and label at comc.npt need the arc to have ended on the page.
            If COM5.onpageflag <> 2 Then GoTo sub2
            If ht < 0.05 Then GoTo sub2
            anga = comc.apt + Math.PI
            findpt(comc.npt, IWK1, reado, anga)
            plot2(comc.npt, 3, 0, 0, 0)
            plot2(IWK1, 2, 0, 0, 0)
            If COM5.onpageflag <> 2 Then GoTo sub2
            findpt(comc.npt, IWK1, 0.5 * darc, anga - Math.PI / 2)
            pcoord(IWK1, y, x)
            If y < COM5.yminp Then GoTo sub2
            sta = plus(comc.spt)
            angp = pangle(anga)
            If angp > 90 And angp <= 270 Then
                angp = dmod(angp + 180, 360)
                findpt(comc.npt, IWK2, 11 * darc, anga)
                findpt(IWK2, IWK1, 0.5 * darc, anga + Math.PI / 2)
                pcoord(IWK1, y, x)
            End If
            symbol(x, y, ht, sta, 0, angp, 12)
sub2:
        Next i
    End Sub
    ''' <summary>
    ''' Draws an arc about point |k| from j to l. The radius is the distance from the center to j; l
    ''' supplies only the end angle.
    ''' </summary>
    Public Sub pcircl(ByVal j As Integer, ByVal k As Integer, ByVal l As Integer)
        ' Set first so that an early return leaves the next drawing pen-up.
        COM5.onpageflag = 3
        Dim ic As Integer
        ic = Math.Abs(k)
        Dim dab, ds1, ds2, da1, da2, r, x, y As Double
        Dim pang, dac1, dac2 As Double
        Dim barc, xc, yc, xl, yl As Double
        distaz(ic, j, dab, da1)
        distaz(ic, l, ds1, da2)
        If comm.ierrsw <> 0 Then
            Return
        End If
        pcoord(j, y, x)
        pcoord(ic, yc, xc)
        pcoord(l, yl, xl)
        plot(x, y, 3)
        If comm.ierrsw <> 0 Then
            Return
        End If
        ' A negative k sweeps from the start angle to the end angle, a positive k from end to
        ' start; page angles grow counterclockwise, so the sign reverses the turn.
        If k < 0 Then
            dac1 = pangle(da1)
            dac2 = pangle(da2)
        Else
            dac1 = pangle(da2)
            dac2 = pangle(da1)
        End If
        ' The sweep is wrapped into [0, 360): from 350 to 10 gives -340, which becomes 20.
        barc = dac2 - dac1
        If barc < 0 Then
            barc = 360 + barc
        End If
        ' Equal start and end points give a full circle.
        If j = l Then
            barc = 360
        End If
        r = dab / COM5.xscale
        arc2(xc, yc, dac1, r, barc)
        ' The pen-up move leaves the pen at l, and plot2 sets onpageflag from whether l is on the
        ' page.
        plot2(l, 3, 0, 0, 0)
    End Sub
    ''' <summary>
    ''' Converts a point to page inches relative to the origin; ypage is returned before xpage.
    ''' </summary>
    Public Sub pcoord(ByVal ipoint As Integer, ByRef ypage As Double, ByRef xpage As Double)
        ' oldpt persists across calls, so a point repeated back to back within one command is
        ' logged once.
        Static oldpt As Integer = 0
        ' This is an exact comparison; scl and ascale assign π/2 directly for an unrotated plot.
        If COM5.refaz = Math.PI / 2 Then GoTo sub20
        ' The origin is placed in work slot 3 just before distaz measures from IWK3.
        comm.xwk(3) = COM5.xorig
        comm.ywk(3) = COM5.yorig
        Dim dst, daz, adif As Double
        distaz(IWK3, ipoint, dst, daz)
        If comm.ierrsw <> 0 Then
            Return
        End If
        ' For example, refaz π/2 and a point 100 due north (daz 0) at scale 50 give adif π/2,
        ' ypage 2 and xpage 0, the same as the direct path.
        adif = COM5.refaz - daz
        dst = dst / COM5.xscale
        ypage = dst * Math.Sin(adif)
        xpage = dst * Math.Cos(adif)
        GoTo sub22
sub20:
        Dim yy, xx As Double
        recall(ipoint, yy, xx)
        If comm.ierrsw <> 0 Then
            Return
        End If
        ypage = (yy - COM5.yorig) / COM5.xscale
        xpage = (xx - COM5.xorig) / COM5.xscale
sub22:
        If ipoint > 0 Then
            If COM5.jplot <> comm.idito Or ipoint <> oldpt Then
                COM5.jplot = comm.idito
                oldpt = ipoint
                PrintLine(comm.mout, "   Plot point " & ifmt(ipoint, 5) & "    y=" & xfmt(ypage, 8, 2) & " in      x=" & xfmt(xpage, 8, 2) & " in")
            End If
        End If
        ' An off-page point is only reported and does not set ierrsw; callers test the bounds they
        ' need.
        If ypage < COM5.yminp Or ypage > COM5.ymaxp Or xpage < COM5.xminp Or xpage > COM5.xmaxp Then
            If ipoint > 0 Then
                PrintLine(comm.mout, "          ** ERROR ** Point off the page")
            End If
        End If
    End Sub
    Public Sub pen()
        Dim k As Integer
        k = comm.data(1)
        newpen(k)
    End Sub
    ''' <summary>
    ''' Draws up to three arcs from data(1..9), each triple being start, signed center and end; a
    ''' zero start ends the list.
    ''' </summary>
    Public Sub pla()
        Dim ipen, i, ipe, j, k, l As Integer
        ipen = 3
        l = -2
        For i = 1 To 3
            l = l + 3
            ipe = comm.data(l)
            If ipe = 0 Then
                Return
            End If
            j = comm.data(l + 1)
            ' A triple with no center or no end is an error.
            If j = 0 Then GoTo sub40
            k = comm.data(l + 2)
            If k = 0 Then GoTo sub40
            COM5.onpageflag = 3
            ' The first arc starts pen-up; later arcs use the pen code pcircl left, so a line
            ' joins the previous end to the next start when that end was on the page.
            plot2(ipe, ipen, 0, 0, 0)
            If comm.ierrsw <> 0 Then
                Return
            End If
            pcircl(ipe, j, k)
            ipen = COM5.onpageflag
            If comm.ierrsw <> 0 Then Return
        Next i
        Return

sub40:
        PrintLine(comm.mout, "   ** ERROR ** Number of points must be a multiple of 3")
        COM5.onpageflag = 3
        comm.ierrsw = 1
    End Sub
    ''' <summary>
    ''' Draws and annotates lines: from data(1) to data(2), or, when data(2) is negative, each
    ''' segment of the run data(1), data(1)+1 … |data(2)|.
    ''' </summary>
    Public Sub pl2()
        Dim j, k, l As Integer
        Dim i, idec, mcode, lage As Integer
        Dim fact, dist, direc, rread, pagelen As Double
        Dim sktx, skty, height, rx, ry As Double
        Dim i2, is1, ie1, i4 As Integer
        Dim szero As Double
        j = comm.data(1)
        k = comm.data(2)
        i = comm.data(3)
        ' data(3) packs four digits: thousands idec (join points), hundreds mcode (markers), tens
        ' l (distance label side), units lage (bearing label side). Zero means 1200; for example
        ' 1221 gives 1, 2, 2, 1.
        If i = 0 Then
            i = 1200
        End If
        idec = i \ 1000
        i = i - idec * 1000
        mcode = i \ 100
        i = i - mcode * 100
        l = i \ 10
        lage = i - l * 10
        szero = 0
        ' When both labels share a side, the bearing is moved 1.1 heights further out so the two
        ' lines of text do not overlap.
        If l = lage Then
            szero = 1.1
        End If
        sktx = comm.data(4)
        skty = comm.data(5)
        ' Dash and gap must both be set; if either is zero the line is solid.
        If sktx = 0 Then
            skty = 0
        End If
        If skty = 0 Then
            sktx = 0
        End If
        is1 = j
        i2 = Math.Abs(k)
        ie1 = i2
        ' A run must go upward from the start.
        If k < 0 And i2 <= is1 Then GoTo bad_range
        If k < 0 Then
            ' In run mode each pass draws one segment.
            ie1 = is1 + 1
        End If
        plot2(is1, 3, mcode, 0, 0)
        If comm.ierrsw <> 0 Then GoTo exit_gate
loop1:
        i4 = 3
        ' The pen goes down only when joining is asked for and the previous point was on the page;
        ' otherwise the end point is only marked.
        If idec <> 0 And COM5.onpageflag = 2 Then
            i4 = 2
        End If
        plot2(ie1, i4, mcode, sktx, skty)
        If comm.ierrsw <> 0 Then GoTo exit_gate
        If COM5.onpageflag <> 2 Then GoTo skpgrid
        distaz(is1, ie1, dist, direc)
        Dim angp As Double
        Dim ang As Double
        angp = pangle(direc)
        ang = direc
        Dim irecu As Integer
        irecu = is1
        ' Text that would read upside down is turned 180°, and its position is measured back from
        ' the far end; ang keeps the original direction for the bearing text.
        If angp > 90 And angp <= 270 Then
            angp = dmod(angp + 180, 360)
            irecu = ie1
            direc += Math.PI
        End If
        pagelen = dist / COM5.xscale
        ' Segments shorter than 0.5 in on the page get no labels.
        If pagelen < 0.5 Then GoTo skpgrid
        ' For example, a distance of 200 at scale 50 is 4 in, so fact = 0.36, capped to 0.1;
        ' height is then 5 ground units and rread = 100 − 25 = 75, which centres about ten
        ' characters on the midpoint.
        fact = pagelen * 0.09
        If fact > STDLETTERHT Then
            fact = STDLETTERHT
        End If
        height = fact * COM5.xscale
        rread = dist * 0.5 - height * 5

        findpt(irecu, IWK1, rread, direc)
        Dim anga As Double
        ' l of 1 and 2 put the distance on opposite sides, with offsets of 0.3333 and 1.3333
        ' heights.
        If l >= 1 And l <= 2 Then
            anga = direc + Math.PI / 2
            If l = 1 Then
                anga = direc - Math.PI / 2
            End If
            rread = height * 1.3333
            If l = 1 Then
                rread = height * 0.3333
            End If
            findpt(IWK1, IWK2, rread, anga)
            pcoord(IWK2, ry, rx)
            If ry < COM5.yminp Then GoTo skpgrid
            number(rx, ry, fact, dist, angp, 2 + comm.metric)
        End If
        If lage < 1 Or lage > 2 Then GoTo skpgrid
        anga = direc + Math.PI / 2
        If lage = 1 Then
            anga = direc - Math.PI / 2
        End If
        rread = height * (1.3333 + szero)
        If lage = 1 Then
            rread = height * (0.3333 + szero)
        End If
        findpt(IWK1, IWK2, rread, anga)
        pcoord(IWK2, ry, rx)
        If ry < COM5.yminp Then GoTo skpgrid
        ' The bearing is 13 characters from pbear and uses the original segment direction.
        symbol(rx, ry, fact, pbear(ang), 0, angp, 13)
skpgrid:
        ' A single segment finishes here on its first pass, because ie1 already equals i2.
        If ie1 >= i2 Then GoTo exit_gate
        is1 += 1
        ie1 += 1
        ' The labels moved the pen, so when segments are joined or marked, the new start is loaded
        ' into work slot 1 and reached with a pen-up move through IWK1.
        If idec Or mcode Then
            recall(is1, comm.ywk(1), comm.xwk(1))
            plot2(IWK1, 3, 0, 0, 0)
        End If
        GoTo loop1
bad_range:
        PrintLine(comm.mout, "   ** ERROR ** Invalid range of points")
        comm.ierrsw = 1
' Leaves the pen-up state for the next command, also after an error.
exit_gate:
        COM5.onpageflag = 3
    End Sub
    ''' <summary>
    ''' Moves or draws to point j, marks it as mcode asks, and records whether the pen ended on the
    ''' page.
    ''' </summary>
    Public Sub plot2(ByVal j As Integer, ByVal ipen As Integer, ByVal mcode As Integer, ByVal dashl As Double, ByVal gapl As Double)
        Dim x, y, rn As Double
        pcoord(j, y, x)
        If comm.ierrsw <> 0 Then
            Return
        End If
        ' Only the lower page-y limit is tested here; a point at or below it is not plotted.
        If y <= COM5.yminp Then
            COM5.onpageflag = 3
            Return
        End If
        If dashl <= 0 Then
            plot(x, y, ipen)
        End If
        If dashl > 0 Then
            dash(x, y, dashl, gapl)
        End If
        ' 2 records that the pen rests on an on-page point, so callers may draw on from it.
        COM5.onpageflag = 2
        If mcode < 1 Then Return
        ' mcode 1 draws a small marker; mcode 2 also writes the point number 0.1 in to the right
        ' and 0.15 in below.
        symbol(x, y, 0.05, "1", 1, 0, -1)
        If mcode < 2 Then GoTo sub69
        rn = j
        number(x + STDLETTERHT, y - STDLETTERHT * 1.5, STDLETTERHT, rn, 0, -1)
sub69:
        ' Markers and numbers move the pen, so it is moved back pen-up before the next line.
        plot(x, y, 3)
    End Sub
    ''' <summary>
    ''' Plots a point list: code 81 joins the points with markers and numbers, 82 joins them without
    ''' markers, and 85 keeps the pen up and only marks each point.
    ''' </summary>
    Public Sub plt()
        Dim i, ipen, mcode As Integer
        ipen = 3
        mcode = 2
        If comm.idito = 82 Then mcode = 0
        For i = 1 To MDAT
            Dim j As Integer
            j = comm.data(i)
            If j = 0 Then Return
            plot2(j, ipen, mcode, 0, 0)
            If comm.ierrsw <> 0 Then Return
            If comm.idito <> 85 Then ipen = COM5.onpageflag
        Next i
    End Sub
    Public Sub scl()
        ' A scale command ends auto-plot recording: the file is closed and the flag set so call5
        ' plots directly.
        If comm.autoplotflag <> -99 Then
            FileClose(comm.file4)
            comm.autoplotflag = -99
        End If
        COM5.yorig = comm.data(1)
        COM5.xorig = comm.data(2)
        ' Zero fields take defaults: scale 100, height 30 and width 30.
        COM5.xscale = comm.data(3)
        If COM5.xscale = 0 Then
            COM5.xscale = 100
        End If
        COM5.ht = comm.data(4)
        If COM5.ht = 0 Then
            COM5.ht = 30
        End If
        COM5.wd = comm.data(5)
        If COM5.wd = 0 Then
            COM5.wd = 30
        End If
        ' The first plot sets up the plotter; later plots are placed wd+1 in along x with a -3 pen
        ' code.
        If comm.iplot = 0 Then
            plots(COM5.wd, COM5.ht, 14)
        End If
        If comm.iplot <> 0 Then
            plot(COM5.wd + 1, 0, -3)
        End If
        If comm.iplot = 0 And iwhich(0) <> 3 Then
            newpen(7)
        End If
        COM5.onpageflag = 3
        comm.plotno += 1
        Dim i, i1 As Integer
        Dim deg, xmin, adirec, xsec As Double
        ' The horizontal axis bears π/2 unless data(6..9) give a quadrant bearing; data(6) = 1
        ' with data(7) = 90 leaves refaz exactly π/2 whatever the minutes and seconds are.
        COM5.refaz = Math.PI / 2
        If comm.data(6) = 0 Then GoTo sub19
        i1 = comm.data(6)
        deg = comm.data(7)
        xmin = comm.data(8)
        xsec = comm.data(9)
        If i1 = 1 And deg = 90 Then GoTo sub19
        radian(deg, xmin, xsec, COM5.refaz)
        brtoaz(i1, COM5.refaz)
        If comm.ierrsw <> 0 Then
            Return
        End If
sub19:
        ' An origin y of -999 makes data(2) a point number whose coordinates become the origin.
        If COM5.yorig <> -999 Then GoTo sub20
        i = COM5.xorig
        recall(i, COM5.yorig, COM5.xorig)
        If comm.ierrsw <> 0 Then
            Return
        End If
sub20:
        adirec = COM5.refaz
        PrintLine(comm.mout, "     Plot number " & ifmt(comm.plotno, 4))
        PrintLine(comm.mout, "     y origin =" & xfmt(COM5.yorig, 14, 2) & "   x xorigin =" & xfmt(COM5.xorig, 14, 2))
        PrintLine(comm.mout, "     Scale=" & xfmt(COM5.xscale, 12, 2) & "     ht=" & xfmt(COM5.ht, 12, 2) & "   wd=" & xfmt(COM5.wd, 12, 2))
        PrintLine(comm.mout, "     Bearing of horizontal axis= " & az2brp(adirec, 1))
        ' A scale below 1 is rejected; a height beyond ±33 or a width beyond ±100 is replaced
        ' after the original values were printed.
        If COM5.xscale < 1 Then GoTo bad_scale
        If COM5.ht < -33 Or COM5.ht > 33 Or COM5.ht = 0 Then
            PrintLine(comm.mout, "   Warning - Invalid height:" & xfmt(COM5.ht, 12, 1) & ".   33.0 used instead.")
            COM5.ht = 33
        End If
        If COM5.wd < -100 Or COM5.wd > 100 Or COM5.wd = 0 Then
            PrintLine(comm.mout, "   Warning - Invalid width:" & xfmt(COM5.wd, 12, 1) & ".   80.0 used instead.")
            COM5.wd = 80
        End If
        comm.iplot = comm.idito
        COM5.ymaxp = COM5.ht + 0.5
        COM5.xmaxp = COM5.wd + 0.5
        COM5.yminp = -0.5
        COM5.xminp = -0.5
        ' A negative size makes the page range symmetric about the origin: ht -10 gives yminp
        ' -10.5 and ymaxp 10.5.
        If COM5.ht < 0 Then
            COM5.yminp = COM5.ht - 0.5
            COM5.ymaxp = 0.5 - COM5.ht
        End If
        If COM5.wd < 0 Then
            COM5.xminp = COM5.wd - 0.5
            COM5.xmaxp = 0.5 - COM5.wd
        End If
        Return
bad_scale:
        PrintLine(comm.mout, " ** ERROR ** Invalid scale")
        comm.ierrsw = 1
    End Sub
    ''' <summary>
    ''' Bearing text from az2brp with blanks turned into zeros.
    ''' </summary>
    Public Function pbear(ByVal az As Double) As String
        Dim aa As String
        aa = az2brp(az, 0)
        aa = Replace(aa, " ", "0")
        Return aa
    End Function
    ''' <summary>
    ''' Puts "+" after the fifth character of the formatted station, and turns a blank right after
    ''' it into "0". For example, a right-aligned "      5.25" becomes "     +05.25".
    ''' </summary>
    Public Function plus(ByVal sta As Double) As String
        Dim aa As String
        If comm.metric = 1 Then
            aa = xfmt(sta, 11, 3)
        Else
            aa = xfmt(sta, 10, 2)
        End If
        aa = Left(aa, 5) & "+" & Mid(aa, 6)
        If Mid(aa, 7, 1) = " " Then Mid(aa, 7, 1) = "0"
        Return aa
    End Function
    Public Sub dash(ByVal x As Double, ByVal y As Double, ByVal dashl As Double, ByVal gapl As Double)
        ' Negative lengths, or a cycle shorter than 0.001, return without moving the pen.
        If dashl < 0 Or gapl < 0 Then Return
        If dashl + gapl < 0.001 Then Return
        Dim i, nseg As Integer
        Dim xpos, ypos, rlen, dashx, dashy, gapx, gapy, xs, ys, xg, yg As Double
        ' The dashes start from the current pen position, which is returned by where.
        where(xs, ys, xg)
        xpos = x - xs
        ypos = y - ys
        rlen = Math.Sqrt(xpos * xpos + ypos * ypos)
        ' Whole dash-plus-gap cycles only; the final plot draws the rest solid. For example, a
        ' length of 1.0 with dash 0.2 and gap 0.1 gives 3 cycles covering 0.9, then 0.1 solid.
        nseg = Fix(rlen / (dashl + gapl))
        ' A zero length also gives nseg 0, which avoids dividing by rlen.
        If nseg = 0 Then GoTo enddash
        dashx = dashl * xpos / rlen
        dashy = dashl * ypos / rlen
        gapx = gapl * xpos / rlen
        gapy = gapl * ypos / rlen
        For i = 1 To nseg
            xs += dashx
            ys += dashy
            plot(xs, ys, 2)
            xs += gapx
            ys += gapy
            plot(xs, ys, 3)
        Next i
enddash:
        plot(x, y, 2)
    End Sub
    ''' <summary>
    ''' Fits the origin and scale either to the given extents (used when either maximum is nonzero)
    ''' or to the point numbers in data.
    ''' </summary>
    Public Sub ascale(ByVal ymine As Double, ByVal ymaxe As Double, ByVal xmine As Double, ByVal xmaxe As Double)
        If comm.iplot <> 0 And comm.iplot <> 79 Then
            plot(COM5.wd + 1, 0, -3)
        End If
        If comm.iplot = 0 Then
            plots(0, 0, 14)
        End If
        If comm.iplot = 0 And iwhich(0) <> 3 Then
            newpen(7)
        End If
        COM5.onpageflag = 3
        ' Right after another auto-scale command, the extents and plot number carry over, so
        ' several cards widen one plot; otherwise the sentinels and a 10 × 10 in page at scale 5
        ' are set.
        If comm.iplot <> 79 Then
            comm.plotno += 1
            COM5.refaz = Math.PI / 2
            COM5.yorig = 9.99E+27
            COM5.xorig = 9.99E+27
            COM5.ymax = -9.99E+27
            COM5.xmax = -9.99E+27
            COM5.ht = 10
            COM5.wd = 10
            COM5.xscale = 5
        End If
        If comm.autoplotflag = 5 Then
            COM5.ht = 10
            COM5.wd = 10
        End If
        Dim i, j As Integer
        Dim x, y, yy, xx, init As Double
        If xmaxe <> 0 Or ymaxe <> 0 Then GoTo autop1
        ' Zero point numbers are skipped, as are points whose recall sets ierrsw.
        For i = 1 To comm.ndata
            If comm.data(i) <> 0 Then
                j = comm.data(i)
                recall(j, y, x)
            Else
                GoTo 21
            End If
            If comm.ierrsw <> 0 Then GoTo 21
            yy = y
            xx = x
            If yy < COM5.yorig Then
                COM5.yorig = yy
            End If
            If xx < COM5.xorig Then
                COM5.xorig = xx
            End If
            If yy > COM5.ymax Then
                COM5.ymax = yy
            End If
            If xx > COM5.xmax Then
                COM5.xmax = xx
            End If
21:
        Next i
        GoTo sub21
autop1:
        COM5.xorig = xmine
        COM5.yorig = ymine
        COM5.xmax = xmaxe
        COM5.ymax = ymaxe
sub21:
        ' If the sentinel is still in place, no point was found.
        If COM5.yorig = 9.99E+27 Then
            PrintLine(comm.mout, " *** ERROR *** No points specified")
            comm.ierrsw = 1
            Return
        End If
        ' Extents are rounded outward to hundreds, with CInt rounding to the nearest whole number:
        ' 1234 gives 11.34, so the origin becomes 1100, and 13.34, so the maximum becomes 1300.
        COM5.yorig = CInt((COM5.yorig - 100) / 100) * 100
        COM5.xorig = CInt((COM5.xorig - 100) / 100) * 100
        COM5.xmax = CInt((COM5.xmax + 100) / 100) * 100
        COM5.ymax = CInt((COM5.ymax + 100) / 100) * 100
        ' The scale grows just enough for the span to fit the height, and then the width.
        If (COM5.ymax - COM5.yorig) / COM5.xscale > COM5.ht Then
            COM5.xscale = (COM5.ymax - COM5.yorig) / COM5.ht
        End If
        If (COM5.xmax - COM5.xorig) / COM5.xscale > COM5.wd Then
            COM5.xscale = (COM5.xmax - COM5.xorig) / COM5.wd
        End If
        ' A raised scale becomes a multiple of 10 at least about 5 above the fitted value: 123.4
        ' gives 130, and 200 gives 210.
        If COM5.xscale <> 5 Then
            COM5.xscale = CInt((COM5.xscale + 9.99999) / 10) * 10
        End If
        Dim adirec As Double
        adirec = COM5.refaz
        PrintLine(comm.mout, "     Plot number " & ifmt(comm.plotno, 4))
        PrintLine(comm.mout, "     Y origin =" & xfmt(COM5.yorig, 14, 2) & "   x origin =" & xfmt(COM5.xorig, 14, 2))
        PrintLine(comm.mout, "     Scale=" & xfmt(COM5.xscale, 12, 2) & "     ht=" & xfmt(COM5.ht, 12, 2) & "   wd=" & xfmt(COM5.wd, 12, 2))
        PrintLine(comm.mout, "     Bearing of horizontal axis= " & az2brp(adirec, 1))
        comm.iplot = comm.idito
        ' Page limits here always start at zero, because ascale never sets a negative size.
        COM5.ymaxp = COM5.ht + 0.5
        COM5.xmaxp = COM5.wd + 0.5
        COM5.yminp = -0.5
        COM5.xminp = -0.5
    End Sub
    ''' <summary>
    ''' While auto-plot is on, records a drawing command for replay: its points widen the extents,
    ''' and a card holding the command and its point numbers goes to comm.file4.
    ''' </summary>
    Public Sub autop1(ByVal cmd As String, ByVal i As Integer, ByVal j As Integer, ByVal k As Integer)
        If comm.autoplotflag < 0 Then
            Return
        End If
        Dim ic As String
        ic = UCase(cmd)
        autop2(i)
        If j Then
            autop2(j)
        End If
        ' "PLC" commands leave k out of the extents.
        If Left(ic, 3) <> "PLC" Then
            autop2(k)
        End If
        ' With flag 0, "PLP" cards are not written and "PLT" is written as "PLL".
        If comm.autoplotflag = 0 And Left(ic, 3) = "PLP" Then
            Return
        End If
        If comm.autoplotflag = 0 And Left(ic, 3) = "PLT" Then
            ic = "PLL"
        End If
        ' Each point number takes 8 columns, except that a second number with no third takes 7.
        If k Then
            PrintLine(comm.file4, ic & ifmt(i, 8) & ifmt(j, 8) & ifmt(k, 8))
        Else
            If j Then
                PrintLine(comm.file4, ic & ifmt(i, 8) & ifmt(j, 7))
            Else
                PrintLine(comm.file4, ic & ifmt(i, 8))
            End If
        End If
    End Sub
    Public Sub autop2(ByVal ipoint As Integer)
        'Passed a non zero ipoint. Examines the point -
        'if it is the most extreme point encountered so far, its y,x coords are stored.
        Dim y, x As Double
        ' The first call sets the extents to ±1.0E+30 so that the first point replaces them.
        If comm.ifirstautop2 = 0 Then
            xmaxap = -1.0E+30
            ymaxap = xmaxap
            xminap = 1.0E+30
            yminap = xminap
            comm.ifirstautop2 = 1
        End If
        ' -381 is a request rather than a point: it hands the collected extents to ascale.
        If ipoint = -381 Then
            ' With nothing recorded the extents are still at their start values, and there is
            ' nothing to scale.
            If xmaxap = -1.0E+30 Then Return
            ascale(yminap, ymaxap, xminap, xmaxap)
            Return
        End If
        If ipoint = 0 Then
            Return
        End If
        recall(ipoint, y, x)
        If comm.ierrsw <> 0 Then
            Return
        End If
        ' Each coordinate is tested against its maximum and its minimum separately.
        If y <= ymaxap Then GoTo sub2
        ymaxap = y
sub2:
        If y >= yminap Then GoTo sub3
        yminap = y
sub3:
        If x <= xmaxap Then GoTo sub4
        xmaxap = x
sub4:
        If x >= xminap Then GoTo sub5
        xminap = x
sub5:
    End Sub
    ''' <summary>
    ''' Ends auto-plot: it fits a scale to the recorded extents and replays the recorded commands.
    ''' </summary>
    Public Sub autop3()
        ' Set before the replay so call5 plots the commands instead of recording them again.
        comm.autoplotflag = -99
        ' ascale leaves comm.iplot at 79, so call5 accepts the replayed drawing commands.
        autop2(-381)
        Dim ss As String
        FileClose(comm.file4)
        ' If no point was recorded, there is no scale and nothing is replayed.
        If xmaxap = -1.0E+30 Then
            Return
        End If
        ss = comm.datapath & "cogoauto.txt"
        comm.file4 = FreeFile()
        FileOpen(comm.file4, ss, OpenMode.Input, OpenAccess.Read)
        ' Each line is passed through check and decode, then dispatched by call5.
        Do Until EOF(comm.file4)
            comm.inrec = LineInput(comm.file4)
            check()
            decode()
            call5()
        Loop
        FileClose(comm.file4)
        comm.autoplotflag = -99
    End Sub
End Module
