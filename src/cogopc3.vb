''' <summary>
''' Computes spiral-curve geometry for a set of survey commands. call3 sends command codes 53 to 61
''' to routines that do several jobs: lay out a spiral from its tangent points, derive one from a
''' chord, place points on it by arc, offset or line intersection, join two spirals, and fit a
''' spiral, curve and spiral between two tangents. Inputs come from comm.data, points are read and
''' written by number through recall, store, distaz and findpt, and results are printed to
''' comm.mout. simsp and splng load the shared COMS fields, and corsp, cursp, linsp, spoff and spsp
''' work on that last spiral, so one of the first two must run before them. Routines check
''' comm.ierrsw after most calls and return early when it is non-zero; those that detect a failure
''' themselves print an error line and set it to 1.
''' </summary>
Module cogopc3

    ''' <summary>
    ''' Dispatches on comm.idito: codes 53 through 61 each run one routine of this module, and any
    ''' other code returns without doing anything.
    ''' </summary>
    Public Sub call3()
        Select Case comm.idito

            Case 53
                simsp()

            Case 54
                splng()

            Case 55
                spoff()

            Case 56
                corsp()

            Case 57
                linsp()

            Case 58
                comsp()

            Case 59
                spsp()

            Case 60
                cursp()

            Case 61
                fit()

        End Select
    End Sub

    ''' <summary>
    ''' Joins two curvatures with a compound spiral of length rs. It derives the two tangent lengths
    ''' from the degrees of curve in data(7) and data(8), places the PI along the direction from nc1
    ''' to ncs, and places nsc by turning vv to the sgnsp side. It overwrites COMS.ncrvs, npisp and
    ''' sgnsp and leaves the other COMS fields alone.
    ''' </summary>
    Public Sub comsp()

        'Compound spiral from point on one spiral light to a point on
        'another spiral

        Static nln As Integer
        Dim ncs As Integer
        Dim nc1 As Integer
        Dim nsc As Integer
        Dim rs As Double
        Dim as1 As Double
        Dim as2 As Double
        Dim vv As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim t1 As Double
        Dim t2 As Double
        Dim temp As Double
        Dim tan2 As Double
        Dim dist As Double
        Dim azb As Double
        Dim azf As Double
        Dim xr As Double
        Dim yr As Double
        Dim xpi As Double
        Dim ypi As Double
        Dim xsc As Double
        Dim ysc As Double

        COMS.ncrvs = CInt(comm.data(1))
        nc1 = CInt(comm.data(2))
        ncs = CInt(comm.data(3))
        COMS.npisp = CInt(comm.data(4))
        nsc = CInt(comm.data(5))
        rs = convert(comm.data(6))
        COMS.sgnsp = comm.data(9)

        ' as1 always gets the larger degree of curve and as2 the smaller. nln records whether
        ' data(7) was the larger (2) or not (1), so the tangents can be put back in input order
        ' below. Equal values take the first branch.
        If comm.data(7) <= comm.data(8) Then
            as1 = comm.data(8)
            as2 = comm.data(7)
            nln = 1
        Else
            as1 = comm.data(7)
            as2 = comm.data(8)
            nln = 2
        End If

        ' Each angle uses the L·D/200 form that simsp uses for its spiral angle, still in degrees
        ' here; rs=200 with degrees 4 and 2 gives y1=4 and x1=2.
        x1 = rs * as2 / 200.0
        y1 = rs * as1 / 200.0

        If comm.metric = 1 Then
            x1 = x1 / ft2m(1)
            y1 = y1 / ft2m(1)
        End If

        ' vv is the total turn, the sum of both angles (6 degrees in the example above).
        vv = x1 + y1

        ' A series in y1−x1 with fixed coefficients, scaled by rs afterwards; this is the only use
        ' of y1, and it uses y1−x1 in degrees.
        temp = 1.4544411 * (y1 - x1) * 0.001
        temp = temp - 1.5823146 * ipow(y1 - x1, 3) * 1.0E-8
        temp = temp + 1.0224255 * ipow(y1 - x1, 5) * 1.0E-13
        temp = temp * rs

        ' 5729.5779513082325 equals 100·180/π, so dividing it by a degree of curve gives that
        ' curve's radius; t1 goes with the flatter curve (as2) and t2 with the sharper one.
        t1 = 5729.5779513082325 / as2
        t2 = 5729.5779513082325 / as1

        If comm.metric = 1 Then
            t1 = ft2m(t1)
            t2 = ft2m(t2)
        End If

        ' From here on only x1 and vv are used as angles, so only they are turned into radians.
        x1 = x1 * (Math.PI / 180.0)
        vv = vv * (Math.PI / 180.0)

        ' tan2 and the new t2 are the two tangent lengths of the compound spiral. Sin(vv) is the
        ' divisor, so vv must not be a multiple of 180 degrees. t2 is reused, so the radius it
        ' held is lost after this line.
        tan2 = (t1 - Math.Cos(x1) * (t1 - t2 - temp) - t2 * Math.Cos(vv)) / Math.Sin(vv)
        t2 = Math.Sin(x1) * (t1 - t2 - temp) + t2 * Math.Sin(vv) - tan2 * Math.Cos(vv)

        ' When the sharper curve came first (nln = 2), the two lengths trade places, so the leg
        ' from ncs to the PI gets the other length.
        If nln = 2 Then
            temp = t2
            t2 = tan2
            tan2 = temp
        End If

        ' Only the azimuth azb is used: the back tangent runs along the direction from nc1 to ncs,
        ' and the PI is set t2 further along it from ncs.
        distaz(nc1, ncs, dist, azb)
        If comm.ierrsw <> 0 Then Exit Sub

        recall(ncs, xr, yr)
        If comm.ierrsw <> 0 Then Exit Sub

        ypi = yr + t2 * Math.Sin(azb)
        xpi = xr + t2 * Math.Cos(azb)
        store(COMS.npisp, xpi, ypi)
        If comm.ierrsw <> 0 Then Exit Sub

        ' The forward tangent turns from azb by the total angle vv, to the side given by sgnsp;
        ' nsc lies tan2 from the PI along it.
        azf = azb + vv * COMS.sgnsp
        ysc = ypi + tan2 * Math.Sin(azf)
        xsc = xpi + tan2 * Math.Cos(azf)
        store(nsc, xsc, ysc)
        If comm.ierrsw <> 0 Then Exit Sub

        ' The wrap comes after nsc is stored, so it only affects the printed forward azimuth, and
        ' it removes only one 2π.
        If azf >= 2.0 * Math.PI Then azf = azf - 2.0 * Math.PI

        PrintLine(comm.mout, "   Compound spiral " & ifmt(COMS.ncrvs, 4))

        print2(ncs, "ncs ")
        print2(COMS.npisp, "npi ")
        print2(nsc, "nsc ")
        If comm.ierrsw <> 0 Then Exit Sub

        ' The label t1 shows the ncs-to-PI length and t2 shows the PI-to-nsc length.
        PrintLine(comm.mout, "   Tangents t1=" & xfmt(t2, 14, 4) & "  t2=" & xfmt(tan2, 14, 4))

        PrintLine(comm.mout, "   Back    az=" & az2prt(azb, 1))
        PrintLine(comm.mout, "   Forward az=" & az2prt(azf, 1))

    End Sub

    ''' <summary>
    ''' Places point namec at distance arc along the last spiral from COMS.nts and prints the
    ''' tangent azimuth there. It needs COMS.xls, thr, sgnsp, azlt and nts, which simsp or splng
    ''' set. An arc longer than COMS.xls is refused with ierrsw = 1.
    ''' </summary>
    Public Sub corsp()

        'Point on circular curve of a spiral hung on a spiral

        Dim namec As Integer
        Dim narc As Integer
        Dim ntemp As Integer
        Dim arc As Double
        Dim tht0 As Double
        Dim t1 As Double
        Dim r2 As Double
        Dim r3 As Double
        Dim r4 As Double
        Dim z1 As Double
        Dim d1 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim xp As Double
        Dim yp As Double
        Dim trker As Double
        Dim azimuth As Double

        namec = CInt(comm.data(1))
        arc = convert(comm.data(2))

        If arc > COMS.xls Then
            PrintLine(comm.mout, "   ** ERROR ** Arc greater than spiral length")
            comm.ierrsw = 1
            Exit Sub
        End If

        ' The angle turned at arc s is (s/L)²·thr, so it grows with the square of the distance;
        ' with L=200, thr=0.2 and arc=100 it is 0.05, a quarter of the full angle. sgnsp carries
        ' the side into the sign.
        tht0 = Math.Pow(arc / COMS.xls, 2) * COMS.thr * COMS.sgnsp
        t1 = tht0 * tht0
        r2 = t1 / 42.0
        r3 = ipow(tht0, 4)
        r4 = r3 / 1320.0

        z1 = t1 / 216.0
        d1 = r3 / 9360.0

        narc = IWK3
        ' Local spiral coordinates come from the series X = s(1 − θ²/10 + θ⁴/216 − θ⁶/9360) and Y
        ' = sθ(1/3 − θ²/42 + θ⁴/1320), put in work slot 3 with Y negated. Slot 1 is then set to
        ' the origin so distaz can measure the chord to that point.
        comm.ywk(3) = -arc * tht0 * (1.0 / 3.0 - r2 + r4)
        comm.xwk(3) = arc * (1.0 - t1 * (0.1 - z1 + d1))

        'Define spiral P.O.T. as point 1

        ntemp = IWK1
        comm.xwk(1) = 0.0
        comm.ywk(1) = 0.0
        distaz(ntemp, narc, x1, y1)

        If comm.ierrsw <> 0 Then Exit Sub

        ' The chord's local direction is turned by azlt − π/2 into the survey frame, and x1, the
        ' chord length, is laid off from nts along it.
        trker = y1 + COMS.azlt - Math.PI / 2.0

        recall(COMS.nts, x2, y2)

        If comm.ierrsw <> 0 Then Exit Sub

        xp = x2 + x1 * Math.Cos(trker)
        yp = y2 + x1 * Math.Sin(trker)

        store(namec, xp, yp)
        If comm.ierrsw <> 0 Then Exit Sub

        printp(namec)
        If comm.ierrsw <> 0 Then Exit Sub

        ' The printed azimuth is the tangent at the point, azlt plus the angle turned, and it is
        ' not reduced below 2π.
        azimuth = COMS.azlt + tht0
        PrintLine(comm.mout, "   Spiral " & ifmt(COMS.ncrvs, 4) & "  arc=" & xfmt(arc, 14, 4) & "  azimuth=" & az2prt(azimuth, 1))

    End Sub

    ''' <summary>
    ''' Searches the last spiral for the point whose distance from point2 equals offset. A pass from
    ''' nts steps the arc forward and a pass from nsc steps it back; when both run, the solution
    ''' nearer point3 is kept in namec. It fails with 'No intersection' in three cases: both ends
    ''' lie within offset of point2, the arc leaves the spiral, or 1000 steps pass.
    ''' </summary>
    Public Sub cursp()

        'Create point on circular curve of a spiral hung on a spiral at
        'offset OFFSET
        Dim ntemp As Integer
        Dim narc As Integer
        Dim nlast As Integer
        Dim nold As Integer
        Dim point2 As Integer
        Dim point3 As Integer
        Dim d1 As Double
        Dim azimuth As Double
        Dim tht0 As Double
        Dim sum1 As Double
        Dim temp As Double
        Dim test As Double
        Dim dold As Double
        Dim dtest As Double
        Dim dchk As Double
        Dim dint As Double
        Dim t1 As Double
        Dim r2 As Double
        Dim r3 As Double
        Dim r4 As Double
        Dim z1 As Double
        Dim d2 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x4 As Double
        Dim y4 As Double
        Dim offset As Double
        Dim namec As Integer
        Dim ipos As Integer
        Dim iintpt As Integer
        Dim bclose As Double

        namec = CInt(comm.data(1))
        offset = convert(comm.data(2))
        point2 = CInt(comm.data(3))
        point3 = CInt(comm.data(4))
        ' Convergence tolerance on the distance error, converted to metres in metric mode.
        bclose = 0.00005

        If comm.metric = 1 Then
            bclose = ft2m(bclose)
        End If

        ipos = 0
        iintpt = 0

        ' ipos records which ends already lie within offset of point2. With 1 (nts only) just the
        ' pass from nsc runs, at label 500. With 2 (nsc only) just the pass from nts runs, at
        ' label 100. With 0 both passes run, nts first.
        ntemp = COMS.nts
        narc = point2
        distaz(ntemp, narc, d1, azimuth)

        If comm.ierrsw <> 0 Then Exit Sub
        If d1 <= offset Then
            ipos = 1
        End If

        ntemp = COMS.nsc
        distaz(ntemp, narc, d1, azimuth)

        If comm.ierrsw <> 0 Then Exit Sub
        If d1 <= offset Then
            ' Both ends within offset leaves no crossing to find.
            If ipos = 1 Then GoTo 400
            ipos = 2
            GoTo 100
        End If

        If ipos > 0 Then GoTo 500

100:    narc = COMS.nts
        ' sum1 = 1 makes each correction lengthen the arc; the pass from nsc sets −1, so its
        ' corrections shorten it.
        sum1 = 1.0
200:    ntemp = point2
        ' The first arc guess is the distance from the pass's starting end to point2, minus
        ' offset; a guess longer than the spiral ends the search with an error.
        distaz(ntemp, narc, d1, azimuth)

        If comm.ierrsw <> 0 Then Exit Sub
        d1 = d1 - offset
        If d1 > COMS.xls Then GoTo 400
        temp = d1

        ' From nsc the guess is measured back from the far end, so temp always holds arc length
        ' from nts.
        If narc = COMS.nsc Then temp = COMS.xls - temp

        Do
            ' The same spiral-point construction as corsp, repeated for each trial arc; each trial
            ' overwrites namec.
            tht0 = Math.Pow(temp / COMS.xls, 2) * COMS.thr * COMS.sgnsp
            t1 = tht0 * tht0
            r2 = t1 / 42.0
            r3 = ipow(tht0, 4)
            r4 = r3 / 1320.0

            z1 = t1 / 216.0
            d2 = r3 / 9360.0

            nlast = IWK3
            comm.ywk(3) = -temp * tht0 * (1.0 / 3.0 - r2 + r4)
            comm.xwk(3) = temp * (1.0 - t1 * (0.1 - z1 + d2))

            nold = IWK1
            comm.xwk(1) = 0.0
            comm.ywk(1) = 0.0
            ntemp = nold
            narc = nlast
            distaz(ntemp, narc, d1, azimuth)

            If comm.ierrsw <> 0 Then Exit Sub

            test = azimuth + COMS.azlt - Math.PI / 2.0

            recall(COMS.nts, x4, y4)

            If comm.ierrsw <> 0 Then Exit Sub

            x1 = x4 + d1 * Math.Cos(test)
            y1 = y4 + d1 * Math.Sin(test)

            store(namec, x1, y1)
            If comm.ierrsw <> 0 Then Exit Sub

            ntemp = namec
            narc = point2
            distaz(ntemp, narc, d1, azimuth)

            If comm.ierrsw <> 0 Then Exit Sub

            ' The new error is the trial point's distance to point2 minus offset. Any value below
            ' bclose, including a negative one, ends the loop; otherwise the arc moves by that
            ' error in the direction of sum1.
            d1 = d1 - offset
            If d1 < bclose Then Exit Do

            temp = temp + d1 * sum1
            If temp > COMS.xls Then GoTo 400

            ' iintpt is not reset between the two passes, so the 1000-step cap covers both
            ' together.
            iintpt = iintpt + 1
            If iintpt >= 1000 Then GoTo 400
        Loop

        ' A single pass (ipos > 0) prints its result directly.
        If ipos > 0 Then
            dint = temp
            GoTo 600
        End If
        If sum1 <= 0 Then GoTo 300

        ' After the pass from nts, its point is saved in dold and dtest and its arc in dint before
        ' the pass from nsc overwrites namec.
        recall(namec, dold, dtest)

        If comm.ierrsw <> 0 Then Exit Sub
        dint = temp
500:    narc = COMS.nsc
        sum1 = -1.0
        GoTo 200
300:    ntemp = point3
        ' dchk is the distance from point3 to the second solution; the first solution is rebuilt
        ' in work slot 1 from the saved values and measured from point3 as well.
        narc = namec
        distaz(ntemp, narc, d1, azimuth)

        If comm.ierrsw <> 0 Then Exit Sub

        dchk = d1
        nold = IWK1
        comm.xwk(1) = dtest
        comm.ywk(1) = dold
        narc = nold
        distaz(ntemp, narc, d1, azimuth)

        If comm.ierrsw <> 0 Then Exit Sub

        ' Ties go to the first solution, which is stored back into namec with dint still holding
        ' its arc; otherwise the second stays and its arc replaces dint.
        If d1 <= dchk Then
            store(namec, comm.ywk(1), comm.xwk(1))

            If comm.ierrsw <> 0 Then Exit Sub
            GoTo 600
        End If
        dint = temp
600:    printp(namec)

        If comm.ierrsw <> 0 Then Exit Sub

        ' The printed arc is measured along the spiral from COMS.nts.
        PrintLine(comm.mout, "   Arc from pt. " & ifmt(COMS.nts, 5) & " to pt." & ifmt(namec, 6) & " =" & xfmt(dint, 14, 4))
        Exit Sub
400:    PrintLine(comm.mout, "   ** ERROR ** No intersection")
        comm.ierrsw = 1
    End Sub

    ''' <summary>
    ''' Fits a spiral, a circular curve of degree dc and a spiral, with spiral lengths xl1 and xl2,
    ''' between the line through nsc and ncs and a turn by the deflection angle a1, a2, a3. It
    ''' computes the start distance from nsc, then lays out the pieces by refilling comm.data and
    ''' calling simsp, simcu and simsp (backward), which also reset the COMS fields. With ncrvs = N
    ''' it uses point numbers N+1 to N+8.
    ''' </summary>
    Public Sub fit()

        'Fit spiral-spiral curve in given space

        Dim ncs As Integer
        Dim nsc As Integer
        Dim np1 As Integer
        Dim np2 As Integer
        Dim ideg As Integer
        Dim imin As Integer
        Dim xl1 As Double
        Dim xl2 As Double
        Dim a1 As Double
        Dim a2 As Double
        Dim a3 As Double
        Dim tht0 As Double
        Dim tht1 As Double
        Dim radii As Double
        Dim ln As Double
        Dim r As Double
        Dim shortp As Double
        Dim lovert As Double
        Dim longp As Double
        Dim longt As Double
        Dim ltp As Double
        Dim th2 As Double
        Dim t2 As Double
        Dim v As Double
        Dim d As Double
        Dim x As Double
        Dim xe As Double
        Dim ye As Double
        Dim trkr As Double
        Dim dist As Double
        Dim offs As Double

        COMS.ncrvs = CInt(comm.data(1))
        ncs = CInt(comm.data(2))
        nsc = CInt(comm.data(3))
        ' comm.ipt(1) and the COMS.sta entries set in this routine are not read again within it.
        comm.ipt(1) = nsc
        COMS.dc = comm.data(4)
        xl1 = convert(comm.data(5))
        xl2 = convert(comm.data(6))
        COMS.sta(1) = xl2
        a1 = comm.data(7)
        a2 = comm.data(8)
        a3 = comm.data(9)
        COMS.sgnsp = comm.data(10)

        radian(a1, a2, a3, trkr)
        If comm.ierrsw <> 0 Then Exit Sub

        r = trkr
        COMS.sta(3) = r
        ' radii is the angle turned per unit length for degree dc, so a spiral length times radii
        ' gives that spiral's angle; dc = 2 and xl1 = 200 give ln ≈ 0.0349 rad (2°).
        radii = COMS.dc / 200.0 * (Math.PI / 180.0)
        ' In metric mode it is divided by ft2m(1), as simsp does.
        If comm.metric = 1 Then radii = radii / ft2m(1)
        ln = xl1 * radii
        tht0 = xl2 * radii

        ' Series for the first spiral: longp and ltp become its X and Y. lovert and longp are then
        ' reused as its short tangent Y/sin(ln) and long tangent X − Y·cot(ln), so the names no
        ' longer match their contents.
        lovert = 1.0 - ln * ln / 10.0 + ipow(ln, 4) / 216.0 - ipow(ln, 6) / 9360.0
        longt = ln / 3.0 - ipow(ln, 3) / 42.0 + ipow(ln, 5) / 1320.0 - ipow(ln, 7) / 75600.0
        longp = xl1 * lovert
        ltp = xl1 * longt
        lovert = ltp / Math.Sin(ln)
        longp = longp - ltp * (Math.Cos(ln) / Math.Sin(ln))
        ' For the second spiral only the short tangent is needed, and it is left in shortp.
        longt = tht0 / 3.0 - ipow(tht0, 3) / 42.0 + ipow(tht0, 5) / 1320.0 - ipow(tht0, 7) / 75600.0
        ltp = xl2 * longt
        shortp = ltp / Math.Sin(tht0)

        ' What remains of the deflection r after both spiral angles is the central angle th2 of
        ' the circular curve. v is its radius (100·180/π over dc) and t2 its tangent length
        ' v·tan(th2/2).
        th2 = r - ln - tht0
        COMS.sta(2) = th2
        v = 5729.5779513082325 / COMS.dc
        If comm.metric = 1 Then v = ft2m(v)
        COMS.sta(4) = v
        t2 = v * Math.Sin(th2 / 2.0) / Math.Cos(th2 / 2.0)
        tht1 = Math.PI - th2
        ' xe and ye are the two short tangents, each plus t2, meeting at π − th2. The law of
        ' cosines gives d between their ends, and Atan (kept within ±π/2) gives the angle at the
        ' xe end. After adding ln, a law-of-sines step with angle π − r gives the new xe.
        xe = lovert + t2
        ye = shortp + t2
        d = Math.Sqrt(ye * ye + xe * xe - 2.0 * ye * xe * Math.Cos(tht1))
        x = Math.Atan(ye * Math.Sin(tht1) / (xe - ye * Math.Cos(tht1)))
        tht1 = Math.PI - r
        x = x + ln
        xe = d / Math.Sin(tht1) * Math.Sin(tht1 + x)

        np1 = nsc
        np2 = ncs
        ' Only trkr, the direction from nsc to ncs, is kept. The distance is replaced by xe plus
        ' the first spiral's long tangent, and findpt places N+1 that far from nsc along trkr.
        distaz(np1, np2, dist, trkr)
        If comm.ierrsw <> 0 Then Exit Sub

        dist = xe + longp

        np2 = COMS.ncrvs + 1
        findpt(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub

        ' Inputs for simsp: nts = N+1, npisp = N+2 and nsc = N+3, with a positive length so it
        ' runs forward from N+1. The length is divided by convert(1) because simsp applies convert
        ' to data(6) itself.
        comm.data(1) = COMS.ncrvs
        comm.data(2) = ncs
        comm.data(3) = np2
        comm.data(4) = COMS.ncrvs + 2
        comm.data(5) = COMS.ncrvs + 3

        comm.data(6) = xl1 / convert(1)

        comm.data(7) = COMS.dc
        comm.data(8) = COMS.sgnsp

        Call simsp()

        If comm.ierrsw <> 0 Then Exit Sub
        ' degre2 splits the central angle into degrees, minutes and a3 for simcu, which gets the
        ' first spiral's PI and end point plus N+4 and N+5.
        trkr = th2
        degre2(ideg, imin, a3, trkr)

        If comm.ierrsw <> 0 Then Exit Sub

        comm.data(1) = COMS.ncrvs
        comm.data(2) = COMS.npisp
        comm.data(3) = COMS.nsc
        comm.data(4) = COMS.ncrvs + 4
        comm.data(5) = COMS.ncrvs + 5
        comm.data(6) = COMS.dc
        comm.data(7) = ideg
        comm.data(8) = imin
        comm.data(9) = a3
        comm.data(10) = COMS.sgnsp

        simcu()

        If comm.ierrsw <> 0 Then Exit Sub

        ' The second spiral is laid out backward (negative length) from comm.ipt(2) and
        ' comm.ipt(3), read after simcu returns, giving N+6 and N+7; simsp then flips COMS.sgnsp
        ' and turns COMS.azlt by π.
        comm.data(1) = COMS.ncrvs
        comm.data(2) = comm.ipt(2)
        comm.data(3) = COMS.ncrvs + 7
        comm.data(4) = COMS.ncrvs + 6
        comm.data(5) = comm.ipt(3)
        comm.data(6) = -xl2 / convert(1)
        comm.data(7) = COMS.dc
        comm.data(8) = COMS.sgnsp

        simsp()

        If comm.ierrsw <> 0 Then Exit Sub

        np1 = COMS.ncrvs + 1
        np2 = nsc
        distaz(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub

        PrintLine(comm.mout, "   From pt. " & ifmt(np1, 5) & " to pt." & ifmt(np2, 6) & " dist=" & xfmt(dist, 14, 4))

        np1 = COMS.ncrvs + 7
        distaz(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub

        PrintLine(comm.mout, "   From pt. " & ifmt(np2, 5) & " to pt." & ifmt(np1, 6) & " dist=" & xfmt(dist, 14, 4))

        PrintLine(comm.mout, "   Deflection angle =" & az2prt(r, 1))

        PrintLine(comm.mout, "   Curve central angle =" & az2prt(th2, 1))

        np1 = COMS.ncrvs + 2
        np2 = COMS.ncrvs + 4
        distaz(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub

        ' This undoes the sign flip left by the backward simsp, so the perpendicular turns to the
        ' original side. findpt then places work point IWK1 a radius v from N+3, square to the
        ' line from N+2 to N+4.
        COMS.sgnsp = -COMS.sgnsp
        trkr = trkr + Math.PI / 2.0 * COMS.sgnsp

        np1 = COMS.ncrvs + 3
        np2 = IWK1
        dist = v
        findpt(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub

        np1 = nsc
        distaz(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub
        ' The radial from nsc through that work point meets the curve at distance v from it, so
        ' N+8 is placed offs = dist − v from nsc along the radial.
        offs = dist - v
        dist = offs
        np2 = COMS.ncrvs + 8
        np1 = nsc
        findpt(np1, np2, dist, trkr)

        If comm.ierrsw <> 0 Then Exit Sub
        PrintLine(comm.mout, "")

        PrintLine(comm.mout, "   Radial from " & ifmt(nsc, 5) & " intersects alignment at " & ifmt(np2, 5))

        PrintLine(comm.mout, "   Offset=" & xfmt(offs, 14, 4))
        printp(np2)

    End Sub

    ''' <summary>
    ''' Finds the point of the last spiral that lies on the line from npi through nc and stores it
    ''' in namec. Label 900 acts as a local subroutine: it drops point ik square onto that line,
    ''' stores the foot in work point idone, and returns to label 200 or 400 according to nfind. The
    ''' arc steps forward by the spiral point's distance to the line until that distance is at most
    ''' arcmin.
    ''' </summary>
    Public Sub linsp()

        'Make one arc of a line-spiral hang from another spiral

        Dim az As Double
        Dim azf As Double
        Dim t1 As Double
        Dim temp As Double
        Dim dtest As Double
        Dim dmin As Double
        Dim tht0 As Double
        Dim xa As Double
        Dim bang As Double
        Dim d1 As Double
        Dim r1 As Double
        Dim r2 As Double
        Dim r3 As Double
        Dim r4 As Double
        Dim tan1 As Double
        Dim z1 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim x4 As Double
        Dim y4 As Double
        Dim xsav As Double
        Dim ysav As Double
        Dim ntemp As Integer
        Dim nfind As Integer
        Dim nlast As Integer
        Dim arcmin As Double
        Dim idone As Integer
        Dim kk As Integer
        Dim iflag As Integer
        Dim iposit As Integer
        Dim iprint As Integer
        Dim namec As Integer
        Dim npi As Integer
        Dim np3 As Integer
        Dim nc As Integer
        Dim narc As Integer
        Dim ik As Integer

        namec = CInt(comm.data(1))
        npi = CInt(comm.data(2))
        nc = CInt(comm.data(3))
        narc = CInt(comm.data(4))
        arcmin = 0.00005

        If comm.metric = 1 Then
            arcmin = ft2m(arcmin)
        End If

        iflag = 0
        iposit = 0
        idone = IWK2
        iprint = IWK1
        ' ik starts at COMS.nsc, so the first two trips through label 900 check each spiral end
        ' against the line; either end lying farther than xls from it fails.
        np3 = nc
        ik = COMS.nsc
100:    ntemp = npi
        nfind = 1
        GoTo 900
200:    ntemp = ik
        kk = idone
        distaz(ntemp, kk, t1, az)

        If comm.ierrsw <> 0 Then Exit Sub

        If t1 > COMS.xls Then
            GoTo 1000
        End If

        If ik = COMS.nsc Then
            ik = COMS.nts

            GoTo 100
        End If

        ' The first arc guess is the distance from nts to the line.
        tht0 = t1

300:    bang = Math.Pow(tht0 / COMS.xls, 2) * COMS.thr * COMS.sgnsp
        ' The same spiral-point construction as corsp, for arc tht0 and stored in namec; its foot
        ' on the line is then found through label 900 with nfind = 2.
        r1 = bang * bang
        r2 = r1 / 42.0
        r3 = ipow(bang, 4)
        r4 = r3 / 1320.0

        z1 = r1 / 216.0
        d1 = r3 / 9360.0

        nlast = IWK3
        comm.ywk(3) = -tht0 * bang * (1.0 / 3.0 - r2 + r4)
        comm.xwk(3) = tht0 * (1.0 - r1 * (0.1 - z1 + d1))

        'Create point 1 at spiral P.O.T.

        comm.xwk(1) = 0.0
        comm.ywk(1) = 0.0
        ntemp = iprint
        kk = nlast
        distaz(ntemp, kk, t1, az)

        If comm.ierrsw <> 0 Then Exit Sub

        tan1 = az + COMS.azlt - Math.PI / 2.0
        recall(COMS.nts, x3, y3)

        If comm.ierrsw <> 0 Then Exit Sub

        x1 = x3 + t1 * Math.Cos(tan1)
        y1 = y3 + t1 * Math.Sin(tan1)
        store(namec, x1, y1)

        If comm.ierrsw <> 0 Then Exit Sub
        ntemp = npi
        ik = namec
        nfind = 2
        GoTo 900
400:    ntemp = namec
        kk = idone
        distaz(ntemp, kk, t1, az)

        If comm.ierrsw <> 0 Then Exit Sub

        ' A point within arcmin of the line becomes the candidate: its arc goes to dtest and its
        ' coordinates to xsav and ysav, and the arc is nudged by arcmin. Each hit in a row
        ' replaces the candidate; only after a step that leaves the line (iposit = 1) does a later
        ' hit go to label 600.
        If t1 <= arcmin Then
            If iposit > 0 Then GoTo 600
            iflag = 1
            dtest = tht0
            recall(namec, xsav, ysav)

            If comm.ierrsw <> 0 Then Exit Sub
            tht0 = tht0 + arcmin
            GoTo 500
        End If

        If iflag > 0 Then iposit = 1
        ' Here t1 exceeds arcmin, so each pass moves tht0 forward by at least arcmin and the march
        ' past xls is bounded.
        tht0 = tht0 + t1
500:    If tht0 <= COMS.xls Then GoTo 300

        ' Running off the spiral with no candidate is an error; with one, the saved point is
        ' restored because namec holds the last trial.
        If iflag <= 0 Then
            GoTo 1000
        End If
        GoTo 700
600:    ntemp = narc
        ' With two crossings the one nearer narc is kept: dmin is narc's distance to the second,
        ' and the first is rebuilt in work slot 1 from the saved values. The second stays in
        ' namec, with its arc in dtest, only when the first is strictly farther.
        kk = namec
        distaz(ntemp, kk, t1, az)

        If comm.ierrsw <> 0 Then Exit Sub
        dmin = t1
        comm.xwk(1) = ysav
        comm.ywk(1) = xsav
        kk = iprint
        distaz(ntemp, kk, t1, az)

        If comm.ierrsw <> 0 Then Exit Sub

        If t1 > dmin Then
            dtest = tht0
            GoTo 800
        End If
700:    store(namec, xsav, ysav)

        If comm.ierrsw <> 0 Then Exit Sub
800:    printp(namec)
        PrintLine(comm.mout, "   Arc from pt. " & ifmt(COMS.nts, 5) & " to pt. " & ifmt(namec, 5) & " =" & xfmt(dtest, 14, 4))
        Exit Sub
900:    ntemp = npi
        ' azf is the line's direction and az is square to it, so Sin(xa) is −1 and temp is the
        ' signed distance along the line from npi to the foot from ik.
        kk = np3
        distaz(ntemp, kk, t1, az)

        If comm.ierrsw <> 0 Then Exit Sub
        azf = az
        az = az + Math.PI / 2.0
        xa = azf - az

        recall(ntemp, x4, y4)
        recall(ik, x1, y1)

        If comm.ierrsw <> 0 Then Exit Sub
        temp = ((y1 - y4) * Math.Cos(az) + (x4 - x1) * Math.Sin(az)) / Math.Sin(xa)
        y1 = y4 + temp * Math.Sin(azf)
        x1 = x4 + temp * Math.Cos(azf)
        store(idone, x1, y1)

        If comm.ierrsw <> 0 Then Exit Sub
        If nfind = 1 Then GoTo 200
        If nfind = 2 Then GoTo 400
        Exit Sub
1000:   PrintLine(comm.mout, "   ** ERROR ** No intersection")
        comm.ierrsw = 1
    End Sub

    ''' <summary>
    ''' Lays out a spiral of length |data(6)| and degree data(7), loading the COMS fields from data.
    ''' A length of zero or more runs forward from nts along the direction from ncs to nts and
    ''' computes the PI and nsc. A negative length runs backward from nsc along the direction from
    ''' ncs to nsc and computes the PI and nts. azlt and sgnsp are left as the reference that the
    ''' point routines combine with COMS.nts.
    ''' </summary>
    Public Sub simsp()

        Dim ncs As Integer
        Dim nc As Integer
        Dim ntemp As Integer
        Dim del As Double
        Dim lovert As Double
        Dim longt As Double
        Dim longp As Double
        Dim shortp As Double
        Dim shortt As Double
        Dim tl As Double
        Dim ltp As Double
        Dim stp As Double
        Dim dist As Double
        Dim azl As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim xp As Double
        Dim yp As Double
        Dim vv As Double

        COMS.ncrvs = CInt(comm.data(1))
        ncs = CInt(comm.data(2))
        COMS.nts = CInt(comm.data(3))
        COMS.npisp = CInt(comm.data(4))
        COMS.nsc = CInt(comm.data(5))
        COMS.xls = convert(Math.Abs(comm.data(6)))
        COMS.dc = comm.data(7)
        COMS.sgnsp = comm.data(8)
        ' The spiral angle thr is L·D/200 degrees, converted to radians: L = 200 and D = 2 give 2°
        ' ≈ 0.0349 rad. Metric mode divides by ft2m(1).
        COMS.thr = COMS.xls * COMS.dc / 200.0 * (Math.PI / 180.0)

        If comm.metric = 1 Then
            COMS.thr = COMS.thr / ft2m(1)
        End If

        ' longp and shortp are the spiral's X and Y from the series; shortt = Y/sin(thr) and tl =
        ' X − Y·cot(thr) are its short and long tangents. Both divide by Sin(thr), so thr must not
        ' be zero.
        lovert = 1.0 - square(COMS.thr) / 10.0 + ipow(COMS.thr, 4) / 216.0 - ipow(COMS.thr, 6) / 9360.0
        longt = COMS.thr / 3.0 - ipow(COMS.thr, 3) / 42.0 + ipow(COMS.thr, 5) / 1320.0 - ipow(COMS.thr, 7) / 75600.0
        longp = COMS.xls * lovert
        shortp = COMS.xls * longt
        shortt = shortp / Math.Sin(COMS.thr)
        tl = longp - shortp * (Math.Cos(COMS.thr) / Math.Sin(COMS.thr))
        ntemp = ncs

        If comm.data(6) >= 0 Then
            nc = COMS.nts
            distaz(ntemp, nc, dist, azl)

            If comm.ierrsw <> 0 Then Exit Sub

            recall(COMS.nts, x1, y1)

            If comm.ierrsw <> 0 Then Exit Sub

            ' The PI lies tl along the back tangent from nts; nsc lies X along that tangent and
            ' then Y across it, on the side given by sgnsp.
            yp = y1 + tl * Math.Sin(azl)
            xp = x1 + tl * Math.Cos(azl)
            store(COMS.npisp, xp, yp)

            If comm.ierrsw <> 0 Then Exit Sub
            stp = y1 + longp * Math.Sin(azl)
            ltp = x1 + longp * Math.Cos(azl)
            yp = stp + shortp * Math.Sin(azl + COMS.sgnsp * (Math.PI / 2.0))
            xp = ltp + shortp * Math.Cos(azl + COMS.sgnsp * (Math.PI / 2.0))
            store(COMS.nsc, xp, yp)

            If comm.ierrsw <> 0 Then Exit Sub

            ' vv, the forward tangent azimuth, is used only in the printout.
            vv = azl + COMS.sgnsp * COMS.thr
            COMS.azlt = azl
        Else
            nc = COMS.nsc
            distaz(ntemp, nc, dist, azl)

            If comm.ierrsw <> 0 Then Exit Sub

            recall(COMS.nsc, x2, y2)

            If comm.ierrsw <> 0 Then Exit Sub

            ' Backward case: the PI lies the short tangent from nsc toward ncs. del is that
            ' direction turned by π/2 − thr, and azlt = del + sgnsp·π/2 works out to azl +
            ' sgnsp·thr. nts is reached by going Y along del and then X along azlt.
            yp = y2 + shortt * Math.Sin(azl)
            xp = x2 + shortt * Math.Cos(azl)
            store(COMS.npisp, xp, yp)

            If comm.ierrsw <> 0 Then Exit Sub

            del = azl - (Math.PI / 2.0 - COMS.thr) * COMS.sgnsp
            stp = y2 + shortp * Math.Sin(del)
            ltp = x2 + shortp * Math.Cos(del)

            COMS.azlt = del + Math.PI / 2.0 * COMS.sgnsp
            vv = azl

            yp = stp + longp * Math.Sin(COMS.azlt)
            xp = ltp + longp * Math.Cos(COMS.azlt)

            store(COMS.nts, xp, yp)

            If comm.ierrsw <> 0 Then Exit Sub

        End If

        PrintLine(comm.mout, "   Spiral " & ifmt(COMS.ncrvs, 3) & "  Sign=" & xfmt(COMS.sgnsp, 2, 0) & "  L=" & xfmt(COMS.xls, 14, 4) & "  DC=" & xfmt(COMS.dc, 9, 4) & "  Defln ang=" & az2prt(COMS.thr, 1))

        PrintLine(comm.mout, "   Long  tan l =" & xfmt(tl, 14, 4) & "  az=" & az2prt(COMS.azlt, 1))

        PrintLine(comm.mout, "   Short tan l =" & xfmt(shortt, 14, 4) & "  az=" & az2prt(vv, 1))

        print2(COMS.nts, "nts ")
        print2(COMS.npisp, "npi ")
        print2(COMS.nsc, "nsc ")

        If comm.ierrsw <> 0 Then Exit Sub

        ' Only a strictly positive length exits here, so a zero length takes the forward branch
        ' yet still gets these changes. Otherwise sgnsp is negated and azlt reversed, with one 2π
        ' removed only when azlt exceeds 2π.
        If comm.data(6) > 0 Then Exit Sub
        COMS.sgnsp = -COMS.sgnsp
        COMS.azlt = COMS.azlt + Math.PI

        If COMS.azlt > 2.0 * Math.PI Then COMS.azlt = COMS.azlt - Math.PI * 2.0
    End Sub

    ''' <summary>
    ''' Derives a spiral from its end points nts and nsc and the tangent azimuth at nts, given as
    ''' angle parts in data(5) to data(7) that radian turns into COMS.azlt. From the chord's
    ''' deflection delt it estimates the spiral angle, then the length and degree of curve, and
    ''' stores the PI along the tangent.
    ''' </summary>
    Public Sub splng()

        Dim ltp As Double
        Dim ltt As Double
        Dim dc As Double
        Dim delt As Double
        Dim temp As Double
        Dim azz As Double
        Dim az2r As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim delx As Double
        Dim dely As Double
        Dim shortp As Double
        Dim longp As Double

        COMS.ncrvs = CInt(comm.data(1))
        COMS.nts = CInt(comm.data(2))
        COMS.nsc = CInt(comm.data(3))
        COMS.npisp = CInt(comm.data(4))
        ltp = comm.data(5)
        ltt = comm.data(6)
        dc = comm.data(7)
        COMS.sgnsp = comm.data(8)

        ' azz and az2r first hold the chord length and azimuth from nts to nsc; they are saved in
        ' x2 and y2 before radian overwrites az2r.
        distaz(COMS.nts, COMS.nsc, azz, az2r)

        If comm.ierrsw <> 0 Then Exit Sub

        x2 = azz
        y2 = az2r
        radian(ltp, ltt, dc, az2r)
        COMS.azlt = az2r
        ' delt is the angle between the chord and the tangent, folded into 0 to π.
        delt = Math.Abs(y2 - COMS.azlt)

        If delt > Math.PI Then delt = 2.0 * Math.PI - delt

        ' findpt lays the chord off from nts in direction delt + π/2 into work point IWK1. delx
        ' and dely are the absolute coordinate differences between nts and that point, and the
        ' next lines use them as the spiral's X and Y.
        az2r = delt + Math.PI / 2.0
        azz = x2
        findpt(COMS.nts, IWK1, azz, az2r)

        recall(COMS.nts, y2, x2)

        If comm.ierrsw <> 0 Then Exit Sub

        delx = Math.Abs(x2 - comm.xwk(1))
        dely = Math.Abs(y2 - comm.ywk(1))
        ' The spiral angle is taken as three times the chord deflection plus a cubic term with
        ' fixed coefficients. The length follows from X over the series for X/L, and dc inverts
        ' simsp's thr = L·D/200 relation.
        COMS.thr = 3.0 * (delt + 0.0031 * ipow(171.887337 * delt, 3) * 0.00000483)
        temp = 1.0 - (COMS.thr ^ 2) / 10.0 + ipow(COMS.thr, 4) / 216.0 - ipow(COMS.thr, 6) / 9360.0
        COMS.xls = delx / temp
        COMS.dc = COMS.thr * 200.0 / COMS.xls * (180.0 / Math.PI)

        If comm.metric = 1 Then COMS.dc = ft2m(COMS.dc)

        ' Short and long tangents come from Y and X as in simsp. The PI is stored longp from nts
        ' along azlt, and store receives ltt (built with the cosine) before ltp (built with the
        ' sine).
        shortp = dely / Math.Sin(COMS.thr)
        longp = delx - dely * (Math.Cos(COMS.thr) / Math.Sin(COMS.thr))

        ltp = x2 + longp * Math.Sin(COMS.azlt)
        ltt = y2 + longp * Math.Cos(COMS.azlt)

        store(COMS.npisp, ltt, ltp)

        If comm.ierrsw <> 0 Then Exit Sub

        ' dc is converted to radians and printed through az2prt, so it appears in the angle
        ' format.
        PrintLine(comm.mout, "   Spiral " & ifmt(COMS.ncrvs, 4) & " l=" & xfmt(COMS.xls, 14, 4) & "  dc=" & az2prt(COMS.dc * (Math.PI / 180.0), 1))

        PrintLine(comm.mout, "   Long  tan   l=" & xfmt(longp, 14, 4) & "  az=" & az2prt(COMS.azlt, 1))

        ' Forward azimuth for the printout only, wrapped once if it reaches 2π.
        temp = COMS.azlt + COMS.sgnsp * COMS.thr
        If temp >= 2.0 * Math.PI Then temp = temp - 2.0 * Math.PI

        PrintLine(comm.mout, "   Short tan   l=" & xfmt(shortp, 14, 4) & "  az=" & az2prt(temp, 1))

        print2(COMS.nts, "nts ")
        print2(COMS.npisp, "npi ")
        print2(COMS.nsc, "nsc ")

    End Sub

    ''' <summary>
    ''' Finds the point namec on the last spiral from which npi lies square off the tangent, and
    ''' prints its arc from nts and the offset length. It first checks the angle at each spiral end,
    ''' then corrects the arc by the along-tangent part of the distance to npi, up to 1000 times.
    ''' </summary>
    Public Sub spoff()

        'Intersect an offset to a spiral and define as a point

        Dim bang As Double
        Dim d1 As Double
        Dim r1 As Double
        Dim r2 As Double
        Dim r3 As Double
        Dim r4 As Double
        Dim tan1 As Double
        Dim z1 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim xc As Double
        Dim yc As Double
        Dim az2 As Double
        Dim ntemp As Integer
        Dim nold As Integer
        Dim nlast As Integer

        Dim namec As Integer
        Dim ncs As Integer
        Dim npi As Integer
        Dim nc As Integer
        Dim bclose As Double
        Dim temp As Double
        Dim iflag As Integer
        Dim ip1 As Integer
        Dim kb As Integer
        Dim icnt As Integer
        Dim tdif As Double

        tdif = 0.0
        bclose = 0.00005

        If comm.metric = 1 Then
            bclose = ft2m(bclose)
        End If

        iflag = 0
        ip1 = IWK2
        icnt = 0
        namec = CInt(comm.data(1))
        npi = CInt(comm.data(2))

        ' temp starts as the distance from nsc to npi; it feeds the first arc guess at label 400.
        ntemp = COMS.nsc
        kb = npi
        distaz(ntemp, kb, x1, az2)
        If comm.ierrsw <> 0 Then Exit Sub

        temp = x1

        'DETERMINE INITIAL SIGN OF SPIRAL

        ntemp = COMS.nts
        ' angle1 is tested with nts in the middle and then, from label 350, with nsc in the
        ' middle. Below π/2 or above 3π/2 passes, and strictly between them fails. Exactly π/2 or
        ' 3π/2 makes namec that end point, printed with tdif still 0.
        ncs = npi
        nc = COMS.npisp
200:    az2 = angle1(ncs, ntemp, nc)

        If comm.ierrsw <> 0 Then Exit Sub

        If az2 < Math.PI / 2.0 Then GoTo 350

        If az2 <> Math.PI / 2.0 Then
            If az2 < Math.PI * 3.0 / 2.0 Then GoTo 600
            If az2 > Math.PI * 3.0 / 2.0 Then GoTo 350
        End If

        namec = ntemp
        GoTo 750
350:    If ntemp <> COMS.nts Then GoTo 400
        ntemp = COMS.nsc
        ncs = COMS.npisp
        nc = npi
        GoTo 200
400:    tdif = COMS.xls - temp * Math.Cos(az2)

        'COMPUTE NEXT APPROXMATION OFFSET DISTANCE

450:    bang = (Math.Pow(tdif / COMS.xls, 2)) * COMS.thr * COMS.sgnsp
        ' tdif first guesses the arc as xls minus the projection of the nsc–npi distance through
        ' the angle at nsc. Each pass of label 450 builds the spiral point at arc tdif as corsp
        ' does and stores it in namec.
        r1 = bang * bang
        r2 = r1 / 42.0
        r3 = ipow(bang, 4)
        r4 = r3 / 1320.0

        z1 = r1 / 216.0
        d1 = r3 / 9360.0

        nlast = IWK3
        comm.ywk(3) = -tdif * bang * (1.0 / 3.0 - r2 + r4)
        comm.xwk(3) = tdif * (1.0 - r1 * (0.1 - z1 + d1))

        nold = IWK1
        comm.xwk(1) = 0.0
        comm.ywk(1) = 0.0
        ntemp = nold
        kb = nlast
        distaz(ntemp, kb, x1, az2)
        If comm.ierrsw <> 0 Then Exit Sub

        tan1 = az2 + COMS.azlt - Math.PI / 2.0

        recall(COMS.nts, x2, y2)
        If comm.ierrsw <> 0 Then Exit Sub

        xc = x2 + x1 * Math.Cos(tan1)
        yc = y2 + x1 * Math.Sin(tan1)

        'STORE OFFSET

        store(namec, xc, yc)
        If comm.ierrsw <> 0 Then Exit Sub

        'FORWARD AZIZUTH AND COORDINATES

        az2 = COMS.azlt + bang + Math.PI

        ' az2 is the tangent at the trial point, reversed and wrapped once, so findpt can place
        ' work point ip1 a distance xls behind the point along its tangent.
        If az2 >= Math.PI * 2.0 Then az2 = az2 - Math.PI * 2.0

        'APPROXIMATES DISTANCE TO OFFSET

        ntemp = namec
        kb = ip1
        x1 = COMS.xls

        'APPROXIMATE AZIMUTH TO OFFSET POINT QMOTED FROM END OF
        'DEFLECTION (COMPUTE)

        findpt(ntemp, kb, x1, az2)

        If comm.ierrsw <> 0 Then Exit Sub

        ' y1 is the part of the distance to npi that lies along the tangent, taken from the angle
        ' at namec between ip1 and npi; it is zero when npi is square off the tangent.
        kb = npi
        distaz(ntemp, kb, x1, az2)

        If comm.ierrsw <> 0 Then Exit Sub

        temp = x1
        ncs = ip1

        'COMPUTE ANGLE TO OR FROM SPIRAL CURVE (ASSUMPTION)

        az2 = angle1(ncs, ntemp, kb)

        If comm.ierrsw <> 0 Then Exit Sub

        y1 = temp * Math.Cos(az2)

        'FIRST APPROXMATION ATTEMPT SUCCESSFUL

        If iflag > 0 Then GoTo 750

        ' Once |y1| is within bclose, one more pass at the same tdif rebuilds the point and exits
        ' through iflag. Otherwise tdif moves by −y1, and after 1000 corrections the routine
        ' reports failure.
        If Math.Abs(y1) <= bclose Then
            iflag = 1
            GoTo 450
        End If

        tdif = tdif - y1
        icnt = icnt + 1

        If icnt < 1000 Then GoTo 450

        GoTo 600

750:    printp(namec)
        ' The printed offset is the final distance from namec to npi, and tdif is the arc from
        ' nts.
        ntemp = namec
        kb = npi
        distaz(ntemp, kb, x1, az2)

        PrintLine(comm.mout, "   Arc from " & ifmt(COMS.nts, 5) & " to" & ifmt(namec, 6) & " =" & xfmt(tdif, 14, 4) & "  offset=" & xfmt(x1, 14, 4))

        Exit Sub
600:    PrintLine(comm.mout, "   ** ERROR ** Offset does not intersect spiral")
        comm.ierrsw = 1
    End Sub

    ''' <summary>
    ''' Intersects the last spiral, from COMS.nts along COMS.azlt, with a second spiral from nts
    ''' along the azimuth a1, a2, a3, of length xls2 and radius rad2, and stores the crossing in
    ''' ncs. Intersecting the two tangents gives the starting arc lengths, and Newton steps solved
    ''' by Cramer's rule then refine both arcs.
    ''' </summary>
    Public Sub spsp()

        Dim nts As Integer
        Dim ncs As Integer
        Dim npi As Integer
        Dim ip1 As Integer
        Dim ip2 As Integer
        Dim r1 As Double
        Dim a1 As Double
        Dim a2 As Double
        Dim a3 As Double
        Dim xls2 As Double
        Dim rad2 As Double
        Dim a11 As Double
        Dim a13 As Double
        Dim az As Double
        Dim dang As Double
        Dim dist As Double
        Dim sn1 As Double
        Dim cs1 As Double
        Dim sn2 As Double
        Dim cs2 As Double
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim xp As Double
        Dim yp As Double
        Dim ln As Double
        Dim ne As Double
        Dim s0 As Double
        Dim k10 As Double
        Dim k13 As Double
        Dim ve As Double
        Dim qs As Double
        Dim us As Double
        Dim vesta As Double
        Dim pa As Double
        Dim qa As Double
        Dim pb As Double
        Dim qb As Double
        Dim dpa As Double
        Dim dqa As Double
        Dim det As Double
        Dim transf As Double

        ncs = CInt(comm.data(1))
        nts = CInt(comm.data(2))
        a1 = comm.data(3)
        a2 = comm.data(4)
        a3 = comm.data(5)
        xls2 = convert(comm.data(6))
        rad2 = convert(comm.data(7))
        npi = IWK1

        ' r1 first holds the radius of the last spiral's curve, 100·180/π over COMS.dc; further
        ' down it is reused as the arc length on the first spiral.
        r1 = 100.0 / COMS.dc * (180.0 / Math.PI)

        If comm.metric = 1 Then
            r1 = ft2m(r1)
        End If

        radian(a1, a2, a3, az)
        s0 = az
        sn1 = Math.Sin(COMS.azlt)
        cs1 = Math.Cos(COMS.azlt)
        dang = COMS.azlt - s0
        recall(COMS.nts, x1, y1)
        recall(nts, x2, y2)

        If comm.ierrsw <> 0 Then Exit Sub

        ' The same line-intersection formula as linsp: the distance from COMS.nts along azlt to
        ' the second tangent line, with dang the angle between the tangents. The crossing goes to
        ' work point IWK1.
        dist = ((y2 - y1) * Math.Cos(s0) + (x1 - x2) * Math.Sin(s0)) / Math.Sin(dang)
        yp = y1 + dist * sn1
        xp = x1 + dist * cs1

        'STORE P.O.T on first spiral as point -1

        store(npi, xp, yp)

        If comm.ierrsw <> 0 Then Exit Sub

        'COMPUTE INITIAL VALUE FUNCTIONS

        sn2 = Math.Sin(s0)
        ' a11 and a13 are each spiral's 1/(2RL), so the angle turned at arc s is a·s².
        cs2 = Math.Cos(s0)
        a11 = 1.0 / (2.0 * r1 * COMS.xls)
        a13 = 1.0 / (2.0 * rad2 * xls2)
        ip1 = COMS.nts
        ip2 = IWK1
        distaz(ip1, ip2, dist, az)
        If comm.ierrsw <> 0 Then Exit Sub

        ' Starting arcs: r1 and s0 become the distances from each spiral's start to the tangent
        ' crossing.
        r1 = dist
        ip1 = nts
        distaz(ip1, ip2, dist, az)
        If comm.ierrsw <> 0 Then Exit Sub

        s0 = dist

        'COMPUTE FIRST SPIRAL

100:    ln = r1 - ipow(r1, 5) * (a11 * a11) / 10.0
        ' ln and ne are the first spiral's X and Y at arc r1, from two-term series in a11, and k10
        ' and k13 are their derivatives with respect to r1. ve, qs, us and vesta are the same
        ' quantities for the second spiral at arc s0, negated.
        ne = ipow(r1, 3) * a11 / 3.0 - ipow(r1, 7) * ipow(a11, 3) / 42.0

        'PARTIAL DERS OF LN

        k10 = 1.0 - ipow(r1, 4) * (a11 * a11) / 2.0
        k13 = r1 * r1 * a11 - ipow(r1, 6) * ipow(a11, 3) / 6.0

        ve = ipow(s0, 5) * ipow(a13, 2) / 10.0 - s0
        qs = ipow(s0, 7) * ipow(a13, 3) / 42.0 - ipow(s0, 3) * a13 / 3.0
        us = ipow(s0, 4) * ipow(a13, 2) / 2.0 - 1.0
        vesta = ipow(s0, 6) * ipow(a13, 3) / 6.0 - s0 * s0 * a13

        'ASSEMBLE UP MARTIX

        dpa = ln * sn1 + ne * cs1 + ve * sn2 + qs * cs2 + y1 - y2
        ' dpa and dqa are the y and x gaps between the two spiral points, each rotated from its
        ' local frame by its tangent azimuth. pa, qa and pb, qb are the gap's derivatives with
        ' respect to r1 and s0.
        dqa = ln * cs1 - ne * sn1 + ve * cs2 - qs * sn2 + x1 - x2

        pa = k10 * sn1 + k13 * cs1
        qa = k10 * cs1 - k13 * sn1
        pb = us * sn2 + vesta * cs2
        qb = us * cs2 - vesta * sn2

        'CRAMERS RULE

        det = (pb * dqa - qb * dpa) / (pa * qb - pb * qa)
        ' Cramer's rule gives det, the step for r1, and transf, the step for s0, which drive both
        ' gaps to zero to first order. The loop repeats until |det| + |transf| is at most 0.01
        ' length units, and no count limits it.
        transf = -(qa * det + dqa) / qb

        r1 = r1 + det
        s0 = s0 + transf

        If Math.Abs(det) + Math.Abs(transf) > 0.01 Then GoTo 100

        'STORE SPIRAL-SPIRAL CURVE

        yp = -ve * sn2 - qs * cs2 + y2
        ' The crossing is taken from the second spiral's coordinates, using ve and qs from the
        ' last pass, evaluated before the final correction.
        xp = -ve * cs2 + qs * sn2 + x2
        store(ncs, xp, yp)

        If comm.ierrsw <> 0 Then Exit Sub

        printp(ncs)
        ' The printed distances are the converged arc lengths along each spiral from its start.
        PrintLine(comm.mout, "   Dist from " & ifmt(COMS.nts, 5) & " to intersection point is" & xfmt(r1, 14, 4))

        PrintLine(comm.mout, "   Dist from " & ifmt(nts, 5) & " to intersection point is" & xfmt(s0, 14, 4))

    End Sub

    ''' <summary>
    ''' State of the last spiral, shared by the routines: simsp and splng write it, the point
    ''' routines read it, and comsp and fit overwrite parts of it.
    ''' </summary>
    Public Class COMS
        'COMMON/COMS/

        Public Shared azlt As Double
        ''' <summary>
        ''' azlt (above) is the tangent azimuth used at nts, dc the degree of curve, thr the spiral
        ''' angle in radians, xls the length, and sgnsp a sign factor multiplied into each turn.
        ''' </summary>
        Public Shared dc As Double
        Public Shared sgnsp As Double
        Public Shared thr As Double
        Public Shared xls As Double
        Public Shared ncrvs As Integer
        ''' <summary>
        ''' Point numbers of the PI, the spiral end and the spiral start; fit uses ncrvs as the base
        ''' for the new point numbers it creates.
        ''' </summary>
        Public Shared npisp As Integer
        Public Shared nsc As Integer
        Public Shared nts As Integer
        ''' <summary>
        ''' In this module only fit writes sta, entries 1 to 4: xl2, th2, r and v.
        ''' </summary>
        Public Shared sta(11) As Double

    End Class


End Module
