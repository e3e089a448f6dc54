Module cogopc2
    '     Curves, alignments and stations, dividing, traverse adjustment and profiles

    ' The current alignment: curve numbers in order of stationing (ALN).
    Private alnc(50) As Integer
    Private naln As Integer
    ' Vertical curves 1-50 (VS): no point store holds elevations.
    Private vpvi(50), velev(50), vg1(50), vg2(50), vlen(50) As Double
    Private vdef(50) As Boolean

    'CALL2 calls the following subroutines and functions:
    Sub call2()
        Select Case comm.idito
            Case 33 'Simple curve
                simcu()
            Case 34 'Alignment
                align()
            Case 35 'Define curve
                dcurv()
            Case 36 'Coordinates of a station
                coord()
            Case 37 'Coordinates of a station and offset
                coord()
            Case 38 'Station and offset of a point
                stafc()
            Case 39 'Offset alignment
                offal()
            Case 40 'Divide a line
                divln()
            Case 41 'Divide an arc
                divarc()
            Case 42 'Divide an area
                divarea()
            Case 43 'Traverse adjustment, deflections
                adjust()
            Case 44 'Traverse adjustment, azimuths
                adjust()
            Case 45 'Traverse adjustment, bearings
                adjust()
            Case 46 'Vertical curve
                vercu()
            Case 47 'Elevations on a vertical curve
                verel()
            Case 48 'Even stations
                evens()
            Case 49 'Elevation at an offset
                verel()
            Case 50 'High or low point of a vertical curve
                vercd()
            Case 51 'Slope length
                slope()
            Case 52 'Tangent offset
                tanof()
        End Select
    End Sub

    Sub cleer2()
        ' CLR (and each new job) ends the alignment and the vertical curves with the curve store.
        naln = 0
        For i As Integer = 1 To 50
            vdef(i) = False
        Next
    End Sub

    Private Function noaln() As Boolean
        If naln > 0 Then Return False
        PrintLine(comm.mout, "   ** ERROR ** No alignment defined")
        comm.ierrsw = 1
        Return True
    End Function

    Function badradii(ByVal r1 As Double, ByVal r2 As Double) As Boolean
        ' The same tolerance as segm: both points must lie on one circle.
        If Math.Abs(r1 - r2) <= 0.0005 Then Return False
        PrintLine(comm.mout, "   ** ERROR ** Diff. in radii greater than 0.0005")
        comm.ierrsw = 1
        Return True
    End Function

    Private Function badsign(ByVal sign As Double) As Boolean
        If Math.Abs(sign) = 1 Then Return False
        PrintLine(comm.mout, "   ** ERROR ** Sign not = 1 or -1")
        comm.ierrsw = 1
        Return True
    End Function

    Private Sub savecv(ByVal ncurv As Integer)
        ' Completes comc from npc, npt, nc, r, xsign and stapc (spt 0: computed), then stores curve
        ' ncurv. Tangent azimuths run in the direction of stationing.
        Dim d, delta As Double
        distaz(comc.nc, comc.npc, d, comc.apc)
        distaz(comc.nc, comc.npt, d, comc.apt)
        If comm.ierrsw <> 0 Then Return
        comc.ba = dmod(comc.apc + comc.xsign * HFPI, TWOPI)
        comc.aa = dmod(comc.apt + comc.xsign * HFPI, TWOPI)
        delta = dmod(comc.xsign * (comc.apt - comc.apc), TWOPI)
        If comc.spt = 0 Then comc.spt = comc.stapc + comc.r * delta
        comc.ncurv = ncurv
        storec(ncurv)
    End Sub

    Sub simcu()
        ' SC n nb npc npi npt DC d m s sign [nc [stapc]]; fit calls it with its own data.
        Dim n As Integer = comm.data(1)
        Dim nb As Integer = comm.data(2)
        Dim npc As Integer = comm.data(3)
        Dim npi As Integer = comm.data(4)
        Dim npt As Integer = comm.data(5)
        Dim dc As Double = comm.data(6)
        Dim sign As Double = comm.data(10)
        Dim nc As Integer = comm.data(11)
        Dim r, delta, ba, t, d As Double

        If badsign(sign) Then Return
        If dc <= 0 Then
            PrintLine(comm.mout, "   ** ERROR ** Invalid degree of curve")
            comm.ierrsw = 1
            Return
        End If
        r = 5729.5779513082325 / dc
        If comm.metric = 1 Then r = ft2m(r)
        radian(comm.data(7), comm.data(8), comm.data(9), delta)
        delta = Math.Abs(delta)
        distaz(nb, npc, d, ba)
        If comm.ierrsw <> 0 Then Return
        t = r * Math.Tan(delta / 2)
        findpt(npc, npi, t, ba)
        findpt(npi, npt, t, ba + sign * delta)
        If comm.ierrsw <> 0 Then Return
        ' fit reads the PI and PT back from here.
        comm.ipt(2) = npi
        comm.ipt(3) = npt

        PrintLine(comm.mout, "   Curve " & ifmt(n, 3) & "  Sign=" & xfmt(sign, 2, 0) & "  R=" & xfmt(r, 14, 4) & "  DC=" & xfmt(dc, 9, 4) & "  Delta=" & az2prt(delta, 1))
        PrintLine(comm.mout, "   Tangent T=" & xfmt(t, 14, 4) & "  L=" & xfmt(r * delta, 14, 4) & "  az=" & az2prt(ba, 1))
        print2(npc, "npc ")
        print2(npi, "npi ")
        print2(npt, "npt ")
        If nc = 0 Then Return

        findpt(npc, nc, r, ba + sign * HFPI)
        If comm.ierrsw <> 0 Then Return
        print2(nc, "nc  ")
        comc.npc = npc
        comc.npt = npt
        comc.npi = npi
        comc.nc = nc
        comc.nb = nb
        comc.r = r
        comc.xsign = sign
        comc.stapc = convert(comm.data(12))
        comc.spt = comc.stapc + r * delta
        savecv(n)
    End Sub

    Sub dcurv()
        ' DC n npc stapc R npt spt nc sign [npi], the line DMP writes. R <= 0: the radius comes
        ' from the stored centre; R > 0: the centre is computed and stored.
        Dim n As Integer = comm.data(1)
        Dim r1, r2, az, chord, delta As Double

        comc.npc = comm.data(2)
        comc.stapc = convert(comm.data(3))
        comc.npt = comm.data(5)
        comc.spt = convert(comm.data(6))
        comc.nc = comm.data(7)
        comc.xsign = comm.data(8)
        comc.npi = comm.data(9)
        comc.nb = comc.npc
        If badsign(comc.xsign) Then Return
        If n < 1 Or n > 50 Then
            PrintLine(comm.mout, "   ** ERROR **   Invalid curve number: " & CStr(n))
            comm.ierrsw = 1
            Return
        End If
        If comm.data(4) <= 0 Then
            distaz(comc.nc, comc.npc, r1, az)
            distaz(comc.nc, comc.npt, r2, az)
            If comm.ierrsw <> 0 Then Return
            If badradii(r1, r2) Then Return
            comc.r = r1
        Else
            comc.r = convert(comm.data(4))
            distaz(comc.npc, comc.npt, chord, az)
            If comm.ierrsw <> 0 Then Return
            If chord > 2 * comc.r Then
                PrintLine(comm.mout, "   ** ERROR ** Distance between 2 points is greater than 2*radius")
                comm.ierrsw = 1
                Return
            End If
            findpt(comc.npc, IWK1, chord / 2, az)
            findpt(IWK1, comc.nc, Math.Sqrt(comc.r * comc.r - chord * chord / 4), az + comc.xsign * HFPI)
            If comm.ierrsw <> 0 Then Return
            printp(comc.nc)
        End If
        If comc.npi = 0 Then comc.npi = comc.npc
        savecv(n)
        If comm.ierrsw <> 0 Then Return
        delta = dmod(comc.xsign * (comc.apt - comc.apc), TWOPI)
        If comc.npi <> comc.npc Then
            findpt(comc.npc, comc.npi, comc.r * Math.Tan(delta / 2), comc.ba)
            printp(comc.npi)
        End If
        PrintLine(comm.mout, "   Curve " & ifmt(n, 3) & "  Sign=" & xfmt(comc.xsign, 2, 0) & "  R=" & xfmt(comc.r, 14, 4) & "  Delta=" & az2prt(delta, 1) & "  L=" & xfmt(comc.r * delta, 14, 4))
        PrintLine(comm.mout, "   PC sta=" & plus(comc.stapc) & "   PT sta=" & plus(comc.spt))
    End Sub

    Sub align()
        ' ALN c1 c2 ... ck: the first curve keeps its stations, each next one is stationed on from
        ' the previous PT.
        ' The previous PT and its station carry over to a numeric line that continues the ALN.
        Static npt As Integer
        Static spt As Double
        Dim i As Integer
        Dim d, az, l As Double

        If comm.idito <> comm.iditox Then naln = 0
        For i = 1 To comm.ndata
            If comm.data(i) = 0 Then Continue For
            If naln >= 50 Then
                PrintLine(comm.mout, "   ** ERROR ** More than 50 curves")
                comm.ierrsw = 1
                Return
            End If
            recalc(comm.data(i))
            If naln > 0 And comm.ierrsw = 0 Then distaz(npt, comc.npc, d, az)
            If comm.ierrsw <> 0 Then
                naln = 0
                Return
            End If
            If naln > 0 Then
                l = comc.spt - comc.stapc
                comc.stapc = spt + d
                comc.spt = comc.stapc + l
                comc.nb = npt
                storec(comm.data(i))
            End If
            naln = naln + 1
            alnc(naln) = comm.data(i)
            npt = comc.npt
            spt = comc.spt
            PrintLine(comm.mout, "   Curve " & ifmt(alnc(naln), 3) & "   PC sta=" & plus(comc.stapc) & "   PT sta=" & plus(comc.spt))
        Next
    End Sub

    Private Sub alnpt(ByVal sta As Double, ByRef az As Double)
        ' Puts the point of the current alignment at station sta in work point -1, and its
        ' direction in az.
        Dim i, npt As Integer
        Dim spt, d, th As Double

        If noaln() Then Return
        recalc(alnc(1))
        If comm.ierrsw <> 0 Then Return
        If sta < comc.stapc Then
            az = comc.ba
            findpt(comc.npc, IWK1, sta - comc.stapc, az)
            Return
        End If
        For i = 1 To naln
            recalc(alnc(i))
            If comm.ierrsw <> 0 Then Return
            If sta < comc.stapc Then
                distaz(npt, comc.npc, d, az)
                findpt(npt, IWK1, sta - spt, az)
                Return
            End If
            If sta <= comc.spt Then
                th = (sta - comc.stapc) / comc.r
                az = dmod(comc.ba + comc.xsign * th, TWOPI)
                findpt(comc.nc, IWK1, comc.r, comc.apc + comc.xsign * th)
                Return
            End If
            npt = comc.npt
            spt = comc.spt
        Next
        az = comc.aa
        findpt(comc.npt, IWK1, sta - comc.spt, az)
    End Sub

    Sub coord()
        ' CPA new sta, COF new sta offset (positive right)
        Dim inew As Integer = comm.data(1)
        Dim sta As Double = convert(comm.data(2))
        Dim off As Double = 0
        Dim az As Double

        If comm.idito = 37 Then off = convert(comm.data(3))
        alnpt(sta, az)
        If comm.ierrsw <> 0 Then Return
        findpt(IWK1, inew, off, az + HFPI)
        If comm.ierrsw <> 0 Then Return
        printp(inew)
        PrintLine(comm.mout, "   Sta " & plus(sta) & "  offset=" & xfmt(off, 14, 4) & "  az=" & az2prt(az, 1))
    End Sub

    Private Sub tanft(ByVal ip As Integer, ByVal sta As Double, ByVal az As Double, ByVal lo As Double, ByVal hi As Double, _
                      ByVal yp As Double, ByVal xp As Double, ByRef best As Double, ByRef bsta As Double, ByRef boff As Double)
        ' Foot of (yp, xp) on the tangent from point ip (station sta) along az, between lo and hi
        ' from ip; kept in work point -2 when it is the nearest so far.
        Dim y, x, along, off, d As Double
        recall(ip, y, x)
        along = (yp - y) * Math.Cos(az) + (xp - x) * Math.Sin(az)
        off = (xp - x) * Math.Cos(az) - (yp - y) * Math.Sin(az)
        d = Math.Sqrt(off * off + (along - Math.Min(Math.Max(along, lo), hi)) ^ 2)
        If d >= best Then Return
        best = d
        along = Math.Min(Math.Max(along, lo), hi)
        bsta = sta + along
        boff = off
        findpt(ip, IWK2, along, az)
    End Sub

    Sub stafc()
        ' SFC pt [new]: station and offset of pt from the nearest element of the alignment.
        Dim ip As Integer = comm.data(1)
        Dim inew As Integer = comm.data(2)
        Dim i, npt As Integer
        Dim yp, xp, best, bsta, boff, d, az, th, delta, spt As Double

        If noaln() Then Return
        recall(ip, yp, xp)
        If comm.ierrsw <> 0 Then Return
        best = 1.0E+30
        For i = 1 To naln
            recalc(alnc(i))
            If comm.ierrsw <> 0 Then Return
            If i = 1 Then
                tanft(comc.npc, comc.stapc, comc.ba, -1.0E+30, 0, yp, xp, best, bsta, boff)
            Else
                distaz(npt, comc.npc, d, az)
                tanft(npt, spt, az, 0, d, yp, xp, best, bsta, boff)
            End If
            distaz(comc.nc, ip, d, az)
            th = dmod(comc.xsign * (az - comc.apc), TWOPI)
            delta = (comc.spt - comc.stapc) / comc.r
            If th <= delta And Math.Abs(comc.r - d) < best Then
                best = Math.Abs(comc.r - d)
                bsta = comc.stapc + comc.r * th
                boff = comc.xsign * (comc.r - d)
                findpt(comc.nc, IWK2, comc.r, az)
            End If
            npt = comc.npt
            spt = comc.spt
        Next
        tanft(comc.npt, comc.spt, comc.aa, 0, 1.0E+30, yp, xp, best, bsta, boff)
        If comm.ierrsw <> 0 Then Return
        PrintLine(comm.mout, "   Pt. " & ifmt(ip, 5) & "  sta=" & plus(bsta) & "  offset=" & xfmt(boff, 14, 4))
        If inew = 0 Then Return
        recall(IWK2, yp, xp)
        store(inew, yp, xp)
        If comm.ierrsw = 0 Then printp(inew)
    End Sub

    Sub offal()
        ' OFA offset first: points at the offset opposite every PC and PT of the alignment.
        Dim off As Double = convert(comm.data(1))
        Dim n As Integer = comm.data(2)
        Dim i As Integer

        If noaln() Then Return
        For i = 1 To naln
            recalc(alnc(i))
            findpt(comc.npc, n, off, comc.ba + HFPI)
            If comm.ierrsw <> 0 Then Return
            print2(n, "sta " & plus(comc.stapc))
            findpt(comc.npt, n + 1, off, comc.aa + HFPI)
            If comm.ierrsw <> 0 Then Return
            print2(n + 1, "sta " & plus(comc.spt))
            n = n + 2
        Next
    End Sub

    Sub evens()
        ' ES interval first [offset]: points at the whole multiples of interval from the first PC
        ' to the last PT.
        Dim intv As Double = convert(comm.data(1))
        Dim n As Integer = comm.data(2)
        Dim off As Double = convert(comm.data(3))
        Dim sta, sta2, az As Double

        If noaln() Then Return
        If intv <= 0 Then
            PrintLine(comm.mout, "   ** ERROR ** Interval not positive")
            comm.ierrsw = 1
            Return
        End If
        recalc(alnc(naln))
        sta2 = comc.spt
        recalc(alnc(1))
        sta = Math.Ceiling(comc.stapc / intv - 0.000000001) * intv
        Do While sta <= sta2 + 0.000000001
            alnpt(sta, az)
            findpt(IWK1, n, off, az + HFPI)
            If comm.ierrsw <> 0 Then Return
            print2(n, "sta " & plus(sta))
            n = n + 1
            sta = sta + intv
        Loop
    End Sub

    Sub tanof()
        ' TOF n new x: the curve point x along the back tangent from the PC.
        Dim inew As Integer = comm.data(2)
        Dim x As Double = convert(comm.data(3))
        Dim y As Double

        recalc(comm.data(1))
        If comm.ierrsw <> 0 Then Return
        If x > comc.r Then
            PrintLine(comm.mout, "   ** ERROR ** Distance greater than radius")
            comm.ierrsw = 1
            Return
        End If
        y = comc.r - Math.Sqrt(comc.r * comc.r - x * x)
        findpt(comc.npc, IWK1, x, comc.ba)
        findpt(IWK1, inew, y, comc.ba + comc.xsign * HFPI)
        If comm.ierrsw <> 0 Then Return
        printp(inew)
        PrintLine(comm.mout, "   x=" & xfmt(x, 14, 4) & "  y=" & xfmt(y, 14, 4))
    End Sub

    Sub divln()
        ' DLE p1 p2 n first
        Dim ip1 As Integer = comm.data(1)
        Dim ip2 As Integer = comm.data(2)
        Dim n As Integer = comm.data(3)
        Dim first As Integer = comm.data(4)
        Dim d, az As Double

        distaz(ip1, ip2, d, az)
        If comm.ierrsw <> 0 Then Return
        If n < 1 Then
            PrintLine(comm.mout, "   ** ERROR ** Number of parts less than 1")
            comm.ierrsw = 1
            Return
        End If
        For i As Integer = 1 To n - 1
            findpt(ip1, first + i - 1, i * d / n, az)
            If comm.ierrsw <> 0 Then Return
            printp(first + i - 1)
        Next
        PrintLine(comm.mout, "   Part length=" & xfmt(d / n, 14, 4) & "  az=" & az2prt(az, 1))
        autop1("PLT", ip1, ip2, 0)
    End Sub

    Sub divarc()
        ' DAE pc +-centre pt n first: a positive centre runs clockwise.
        Dim ipc As Integer = comm.data(1)
        Dim ic As Integer = Math.Abs(CInt(comm.data(2)))
        Dim sign As Double = Math.Sign(comm.data(2))
        Dim ip As Integer = comm.data(3)
        Dim n As Integer = comm.data(4)
        Dim first As Integer = comm.data(5)
        Dim r1, r2, a1, a2, theta As Double

        distaz(ic, ipc, r1, a1)
        distaz(ic, ip, r2, a2)
        If comm.ierrsw <> 0 Then Return
        If badradii(r1, r2) Then Return
        If n < 1 Then
            PrintLine(comm.mout, "   ** ERROR ** Number of parts less than 1")
            comm.ierrsw = 1
            Return
        End If
        theta = dmod(sign * (a2 - a1), TWOPI)
        For i As Integer = 1 To n - 1
            findpt(ic, first + i - 1, (r1 + r2) / 2, a1 + sign * i * theta / n)
            If comm.ierrsw <> 0 Then Return
            printp(first + i - 1)
        Next
        PrintLine(comm.mout, "   Part arc=" & xfmt((r1 + r2) / 2 * theta / n, 14, 4) & "  angle=" & az2prt(theta / n, 1))
        autop1("PLC", ipc, ip, sign * ic)
    End Sub

    Private Function sarea(ByVal inew As Integer) As Double
        ' Signed area of the polygon data(5..ndata), inew; shoelace as in areas.
        Dim y1, x1, y2, x2, a As Double
        Dim i As Integer
        recall(inew, y1, x1)
        For i = 5 To comm.ndata + 1
            If i > comm.ndata Then
                recall(inew, y2, x2)
            Else
                recall(comm.data(i), y2, x2)
            End If
            a = a + 0.5 * (x1 * y2 - x2 * y1)
            y1 = y2
            x1 = x2
        Next
        Return a
    End Function

    Sub divarea()
        ' DA new area pa pb p1 ... pk: new on the line pa-pb so that p1 ... pk, new encloses area.
        ' The area is linear in new's position along the line.
        Dim inew As Integer = comm.data(1)
        Dim area As Double = comm.data(2) * convert(1) * convert(1)
        Dim ipa As Integer = comm.data(3)
        Dim ipb As Integer = comm.data(4)
        Dim d, az, a0, a1, t As Double

        distaz(ipa, ipb, d, az)
        If comm.ierrsw <> 0 Then Return
        If comm.ndata < 6 Then
            PrintLine(comm.mout, "   ** ERROR ** At least two polygon points needed")
            comm.ierrsw = 1
            Return
        End If
        findpt(ipa, inew, 0, az)
        a0 = sarea(inew)
        findpt(ipa, inew, 1, az)
        a1 = sarea(inew) - a0
        If comm.ierrsw <> 0 Then Return
        If Math.Abs(a1) < 0.000000001 Then
            PrintLine(comm.mout, "   ** ERROR ** Line parallel to the closing side")
            comm.ierrsw = 1
            Return
        End If
        ' Keep the turning sense the polygon has with new at pb.
        If a0 + a1 * d < 0 Then area = -area
        t = (area - a0) / a1
        findpt(ipa, inew, t, az)
        If comm.ierrsw <> 0 Then Return
        printp(inew)
        prtarea("Area", Math.Abs(sarea(inew)))
    End Sub

    Sub adjust()
        ' ADS start back close / AAS start close / ABS start close, then a leg a line:
        ' new dist d m s (ABS: new dist quad d m s). The leg ending on close ends the traverse,
        ' which is adjusted by the compass rule and stored.
        Static nleg, istart, iclose As Integer
        Static az0 As Double
        Static ipl(500) As Integer
        Static dl(500), yl(500), xl(500) As Double
        Dim d, az, ey, ex, emis, emaz, tot, run, y, x As Double
        Dim i As Integer

        If comm.idito <> comm.iditox Then nleg = -1
        If nleg < 0 Then
            istart = comm.data(1)
            iclose = comm.data(2)
            If comm.idito = 43 Then
                iclose = comm.data(3)
                distaz(comm.data(2), istart, d, az0)
            End If
            recall(istart, y, x)
            recall(iclose, y, x)
            If comm.ierrsw = 0 Then nleg = 0
            Return
        End If

        d = convert(comm.data(2))
        Select Case comm.idito
            Case 43
                radian(comm.data(3), comm.data(4), comm.data(5), az)
                az = az + az0
            Case 44
                If comm.south = 1 Then comm.data(3) = dmod(comm.data(3) + 180, 360)
                radian(comm.data(3), comm.data(4), comm.data(5), az)
            Case 45
                radian(comm.data(4), comm.data(5), comm.data(6), az)
                brtoaz(comm.data(3), az)
        End Select
        If comm.ierrsw <> 0 Or nleg >= 500 Then
            nleg = -1
            comm.ierrsw = 1
            Return
        End If
        az0 = az
        If nleg = 0 Then
            recall(istart, y, x)
        Else
            y = yl(nleg)
            x = xl(nleg)
        End If
        nleg = nleg + 1
        ipl(nleg) = comm.data(1)
        dl(nleg) = d
        yl(nleg) = y + d * Math.Cos(az)
        xl(nleg) = x + d * Math.Sin(az)
        If ipl(nleg) <> iclose Then Return

        recall(iclose, y, x)
        ey = yl(nleg) - y
        ex = xl(nleg) - x
        For i = 1 To nleg
            tot = tot + dl(i)
        Next
        store(IWK1, 0, 0)
        store(IWK2, ey, ex)
        distaz(IWK1, IWK2, emis, emaz)
        PrintLine(comm.mout, "   Misclosure dist=" & xfmt(emis, 14, 4) & "  az=" & az2prt(emaz, 1) & "  length=" & xfmt(tot, 14, 4))
        If emis > 0 Then PrintLine(comm.mout, "   Precision 1:" & CStr(CLng(tot / emis)))
        ' Compass rule: each point moves against the misclosure in proportion to the distance run.
        For i = 1 To nleg - 1
            run = run + dl(i)
            store(ipl(i), yl(i) - ey * run / tot, xl(i) - ex * run / tot)
            If comm.ierrsw <> 0 Then Exit For
            printp(ipl(i))
        Next
        nleg = -1
    End Sub

    Private Function vcurve(ByVal n As Integer) As Boolean
        If n >= 1 And n <= 50 Then
            If vdef(n) Then Return True
        End If
        PrintLine(comm.mout, "   ** ERROR ** Undefined vertical curve: " & CStr(n))
        comm.ierrsw = 1
        Return False
    End Function

    Private Function vel(ByVal n As Integer, ByVal sta As Double, ByRef grade As Double) As Double
        ' Elevation and grade (percent) on vertical curve n, on the tangent grades outside it.
        Dim bvc As Double = vpvi(n) - vlen(n) / 2
        Dim ebvc As Double = velev(n) - vg1(n) * vlen(n) / 200
        Dim x As Double = sta - bvc
        If x <= 0 Then
            grade = vg1(n)
            Return ebvc + vg1(n) * x / 100
        ElseIf x >= vlen(n) Then
            grade = vg2(n)
            Return velev(n) + vg2(n) * (sta - vpvi(n)) / 100
        End If
        grade = vg1(n) + (vg2(n) - vg1(n)) * x / vlen(n)
        Return ebvc + vg1(n) * x / 100 + (vg2(n) - vg1(n)) * x * x / (200 * vlen(n))
    End Function

    Sub vercu()
        ' VS n pvista pvielev g1 g2 L
        Dim n As Integer = comm.data(1)
        Dim g As Double
        If n < 1 Or n > 50 Then
            PrintLine(comm.mout, "   ** ERROR ** Invalid vertical curve number: " & CStr(n))
            comm.ierrsw = 1
            Return
        End If
        vpvi(n) = convert(comm.data(2))
        velev(n) = convert(comm.data(3))
        vg1(n) = comm.data(4)
        vg2(n) = comm.data(5)
        vlen(n) = convert(comm.data(6))
        vdef(n) = True
        PrintLine(comm.mout, "   Vertical curve " & ifmt(n, 3) & "  PVI sta=" & plus(vpvi(n)) & "  elev=" & xfmt(velev(n), 12, 4) & "  g1=" & xfmt(vg1(n), 9, 4) & "%  g2=" & xfmt(vg2(n), 9, 4) & "%  L=" & xfmt(vlen(n), 12, 4))
        PrintLine(comm.mout, "   BVC sta=" & plus(vpvi(n) - vlen(n) / 2) & "  elev=" & xfmt(vel(n, vpvi(n) - vlen(n) / 2, g), 12, 4))
        PrintLine(comm.mout, "   EVC sta=" & plus(vpvi(n) + vlen(n) / 2) & "  elev=" & xfmt(vel(n, vpvi(n) + vlen(n) / 2, g), 12, 4))
    End Sub

    Sub verel()
        ' VE n sta [sta ...]; OE n sta offset slope
        Dim n As Integer = comm.data(1)
        Dim g, e, sta, off As Double
        If Not vcurve(n) Then Return
        If comm.idito = 49 Then
            sta = convert(comm.data(2))
            off = convert(comm.data(3))
            e = vel(n, sta, g) + off * comm.data(4) / 100
            PrintLine(comm.mout, "   Sta " & plus(sta) & "  offset=" & xfmt(off, 12, 4) & "  slope=" & xfmt(comm.data(4), 9, 4) & "%  elev=" & xfmt(e, 12, 4))
            Return
        End If
        For i As Integer = 2 To comm.ndata
            sta = convert(comm.data(i))
            e = vel(n, sta, g)
            PrintLine(comm.mout, "   Sta " & plus(sta) & "  elev=" & xfmt(e, 12, 4) & "  grade=" & xfmt(g, 9, 4) & "%")
        Next
    End Sub

    Sub vercd()
        ' CD n: where the grade is zero
        Dim n As Integer = comm.data(1)
        Dim x, g As Double
        If Not vcurve(n) Then Return
        If vg1(n) = vg2(n) Then
            x = -1
        Else
            x = -vg1(n) * vlen(n) / (vg2(n) - vg1(n))
        End If
        If x < 0 Or x > vlen(n) Then
            PrintLine(comm.mout, "   High or low point falls outside the curve")
            Return
        End If
        x = x + vpvi(n) - vlen(n) / 2
        If vg2(n) < vg1(n) Then
            PrintLine(comm.mout, "   High point sta=" & plus(x) & "  elev=" & xfmt(vel(n, x, g), 12, 4))
        Else
            PrintLine(comm.mout, "   Low point sta=" & plus(x) & "  elev=" & xfmt(vel(n, x, g), 12, 4))
        End If
    End Sub

    Sub slope()
        ' SL p1 p2 e1 e2
        Dim ip1 As Integer = comm.data(1)
        Dim ip2 As Integer = comm.data(2)
        Dim de As Double = convert(comm.data(4)) - convert(comm.data(3))
        Dim d, az As Double

        distaz(ip1, ip2, d, az)
        If comm.ierrsw <> 0 Then Return
        If d < 0.00005 Then
            PrintLine(comm.mout, "   ** ERROR ** Points " & CStr(ip1) & " and " & CStr(ip2) & " coincide")
            comm.ierrsw = 1
            Return
        End If
        PrintLine(comm.mout, "   From pt. " & ifmt(ip1, 5) & " to pt. " & ifmt(ip2, 5) & " dist=" & xfmt(d, 14, 4) & "  grade=" & xfmt(de / d * 100, 9, 4) & "%  slope length=" & xfmt(Math.Sqrt(d * d + de * de), 14, 4))
    End Sub

End Module
