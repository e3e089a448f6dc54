''' <summary>
''' Carries out coordinate geometry commands, with call1 picking a routine by the command code in
''' Comm.idito. The routines locate points, compute inverses, perpendicular offsets, line
''' intersections, arc points, traverse areas, circular segments and circle tangents. Every routine
''' reads its inputs from Comm.data, sets Comm.ierrsw to 1 on failure, returns early whenever a
''' helper leaves ierrsw nonzero, and prints to Comm.mout. Intermediate points go in the scratch
''' point numbers IWK1, IWK2 and IWK3. areas keeps Static state so that one traverse can be fed over
''' several calls of the same command, and segm adds to or subtracts from the Comm.area that areas
''' leaves behind.
''' </summary>
Module cogopc1
    '     Coordinate calculation subroutines

    'CALL1 calls the following subroutines and functions:
    Sub call1()
        ' Codes outside 11 to 32 fall through and do nothing. Each handler reads Comm.idito again
        ' to choose its own variant, so several codes share one routine.
        Select Case Comm.idito       'Locations:
            Case 11 'Location,ptj=pti+dist cos(bear)...
                locat()
            Case 12 'Location,ptj=pti+dist cos(bear), rotated
                locat()
            Case 13 'Location,ptj=pti+dist cos(b1)...
                locat()
            Case 14 'Location,ptj=pti+dist cos(b2)...
                locat()
            Case 15 'Location,ptj from pti & ptk
                locat()

            Case 16 'Inverse, azimuth
                inver()
            Case 17 'Inverse, bearing
                inver()

            Case 18     'PLN command
                pln()

            Case 19            'Intersection-Directions & Points
                inter()
            Case 20            'Intersection-Bearings
                inter()
            Case 21             'Intersection-dir & point
                inter()

            Case 22          'Arcs:
                arc()
            Case 23
                arc()
            Case 24
                arc()
            Case 25
                arc()

            Case 26             'Areas:
                areas()
            Case 27
                areas()
            Case 28
                areas()

            Case 29     'Segments of circles: just area
                segm()
            Case 30             'add area
                segm()
            Case 31             'subtract area
                segm()

            Case 32             'Tangents
                tang()
        End Select
    End Sub
    ''' <summary>
    ''' Finds where a circle of the given radius about ip meets either a reference line through iq
    ''' (codes 22 to 24) or a second circle about iq (code 25). It first finds the foot of the
    ''' perpendicular from the centre, then the half chord by Pythagoras, and stores whichever of
    ''' the two candidate points lies nearer to point imin.
    ''' </summary>
    Sub arc()
        '----------------------------------------------------------------------------------
        'commands: ARC
        '          ARCBE
        '          ARCBB
        '          ARCBBC
        '
        '----------------------------------------------------------------------------------

        Dim irot As Integer, itanx As Integer, iq As Integer, imin As Integer, ip As Integer
        Dim dist1 As Double, dist2 As Double, az1 As Double, az2 As Double, az3 As Double
        Dim dist0 As Double, dist5 As Double

        ' Data layout shared by all arc codes: slot 1 is the point to create, 2 the centre, 3 the
        ' radius (passed through Convert), and 4 the reference point.
        Dim ipsav As Integer = Comm.data(1)
        ip = Comm.data(2)
        Dim radius As Double = Convert(Comm.data(3))
        iq = Comm.data(4)
        Dim dist As Double

        Select Case Comm.idito

            Case 22  'Reference direction from iq to itanx:
                ' Code 22 takes the line direction from iq toward itanx, and slot 6 gives the
                ' point used to choose between the two intersections.
                itanx = Comm.data(5)
                imin = Comm.data(6)

                distaz(iq, itanx, dist, az1)
                If Comm.ierrsw <> 0 Then
                    Exit Sub
                End If
            Case 23  'Reference direction from a bearing:
                imin = Comm.data(8)
                Dim brg As Double = Comm.data(5)
                Dim deg As Double = Comm.data(6)
                Dim min As Double = Comm.data(7)
                ' With the south flag set, the degrees value is turned half a circle before
                ' conversion, so 30 becomes 210 and 300 becomes 120.
                If Comm.south = 1 Then
                    brg = dmod(brg + 180, 360)
                End If
                radian(brg, deg, min, az1)
            Case 24  'Reference direction from a bearing and rotation:
                imin = Comm.data(9)
                irot = Comm.data(5)
                Dim brg As Double = Comm.data(6)
                Dim deg As Double = Comm.data(7)
                Dim min As Double = Comm.data(8)
                radian(brg, deg, min, az1)
                ' brtoaz applies rotation code irot to the angle and can set ierrsw, which is why
                ' the flag is checked straight after.
                brtoaz(irot, az1)
                If (Comm.ierrsw <> 0) Then
                    Exit Sub
                End If
            Case 25  'Arc meeting a second circle of radius intang about iq:
                imin = Comm.data(6)
                Dim intang As Double = Convert(Comm.data(5))
                ' A zero radius on either circle would divide by zero in the cosine formula below,
                ' so it is treated as no intersection.
                If radius = 0 Or intang = 0 Then
                    GoTo lblError
                End If
                '1.  Find distance from the center (ip) to iq.

                distaz(ip, iq, dist2, az2)  'distance, az
                If (Comm.ierrsw <> 0) Then
                    Exit Sub
                End If

                '2.  Check that the two circles intersect.

                Dim drdtot As Double = radius + intang

                ' Snaps a near-touching external tangency to exact contact, so rounding does not
                ' reject circles that just touch.
                If Math.Abs(dist2 - drdtot) < 0.00000001 Then
                    dist2 = drdtot
                End If
                '2a. If the distance is greater than the sum of the radii,
                '    the circles cannot intersect.
                If dist2 > drdtot Then GoTo lblError

                Dim drdmax As Double, drdmin As Double
                If radius >= intang Then
                    drdmax = radius
                    drdmin = intang
                Else
                    drdmax = intang
                    drdmin = radius
                End If
                ' The same snap for internal tangency, where the smaller circle touches the inside
                ' of the larger one.
                If dist2 + drdmin < drdmax And drdmax - dist2 - drdmin < 0.00000001 Then
                    dist2 = drdmax - drdmin
                End If
                '2b. One circle lies inside the other.
                If drdmax > dist2 + drdmin Then GoTo lblError

                Dim arg As Double

                ' By the law of cosines, arg is the cosine of the angle at ip between the line to
                ' iq and the line to an intersection, and dist1 is the radius projected onto
                ' ip→iq. For radius 5, intang 5 and dist2 8: arg = (64+25-25)/80 = 0.8, dist1 = 4,
                ' and later dist3 = 3.
                arg = (dist2 * dist2 + radius * radius - intang * intang) _
                    / (2 * radius * dist2)
                dist1 = radius * arg
                ' az2 still holds the direction from ip to iq, so the foot of the perpendicular is
                ' placed on the line of centres.
                GoTo lblSkip

        End Select

        '----------------------------------------------------------------
        'Find distance and azimuth from beginning of arc to center of arc:
        '
        distaz(iq, ip, dist0, az3)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If

        'Find the angle between az3 and az1.
        az2 = az3 - az1

        ' dist1 is the perpendicular offset of the centre from the reference line: dist0 times the
        ' sine of the angle between iq→ip and the line. For example dist0 10 at 30 degrees gives
        ' 5; with radius 13 the half chord is 12. An offset larger than the radius means the line
        ' misses the circle.
        dist1 = dist0 * Math.Sin(az2)
        If Math.Abs(dist1) > radius Then GoTo lblError
        az2 = az1 - pi / 2
        '            dist1  = the leg from ip perpendicular to the line.

lblSkip:
        ' Half chord length, which is zero at exact tangency so both candidate points coincide.
        Dim dist3 As Double = Math.Sqrt(radius * radius - dist1 * dist1)
        '1.  Find the foot of the perpendicular, iva
        Dim iva As Integer = IWK2
        ' The foot of the perpendicular is made in scratch point IWK2.
        findpt(ip, iva, dist1, az2)

        '2.  Find point on arc, with distance dist3 from iva :
        az2 = az2 - pi / 2
        Dim ivd As Integer = IWK2
        ' Turning a quarter circle puts az2 along the chord, and stepping the half chord from the
        ' foot reaches the first intersection.
        findpt(iva, ivd, dist3, az2)

        '3.  Find point on opposite side of arc from ivd
        Dim dist4 As Double = 2 * dist3
        az2 = az2 + pi
        Dim ive As Integer = IWK3
        ' Reversing direction and stepping the full chord reaches the second intersection, made in
        ' scratch point IWK3.
        findpt(ivd, ive, dist4, az2)
        ' imin decides which intersection is kept, so a zero point number is rejected.
        If imin = 0 Then
            PrintLine(Comm.mout, "   ** ERROR ** M = 0")
            Comm.ierrsw = 1
            Exit Sub
        End If

        distaz(imin, ive, dist5, az2)
        If Not Comm.ierrsw = 0 Then
            Exit Sub
        End If
        distaz(imin, ivd, dist4, az2)
        ' Index 3 and index 2 of ywk/xwk are read as the coordinates of ive and ivd. A tie goes to
        ' ive.
        If dist4 >= dist5 Then  'point ive is at least as close to imin as point ivd
            store(ipsav, Comm.ywk(3), Comm.xwk(3))
        Else : store(ipsav, Comm.ywk(2), Comm.xwk(2))
        End If

        If Comm.ierrsw = 0 Then printp(ipsav)

        ' A negative autoplot flag skips plotting. Otherwise the radius line is drawn, and then
        ' code 22 draws its reference line while the other codes draw iq to the new point.
        If Comm.autoplotflag < 0 Then GoTo lblNOAUTOP
        autop1("PLT", ip, ipsav, 0)
        If Comm.idito = 22 Then
            autop1("PLT", iq, itanx, 0)
        Else : autop1("PLT", iq, ipsav, 0)
        End If
lblNOAUTOP:
        Exit Sub

' Shared exit for every geometric failure above: line misses circle, circles apart, one circle
' inside the other, or a zero radius.
lblError:
        PrintLine(Comm.mout, "   ** ERROR ** No intersection")
        Comm.ierrsw = 1
    End Sub
    ''' <summary>
    ''' Polygon area by the shoelace form, summing half of x(B)·(y(next) − y(prev)) over every
    ''' vertex B. The point list may run over several calls: a zero ends the current list while
    ''' iarean stays 1, and a list reaching the first point again closes the figure and prints the
    ''' total.
    ''' </summary>
    Sub areas()
        '----------------------------------------------------------------------------------
        'commands: AREAB, AREAC, AREAU
        '
        '----------------------------------------------------------------------------------
        Static iarean As Integer, ip1 As Integer, ip As Integer
        Static ipA As Integer, ipB As Integer, ipC As Integer
        Static xpA As Double, xpB As Double, xpC As Double
        Static ypA As Double, ypB As Double, ypC As Double
        Dim j As Integer, i As Integer, dtot As Double, az As Double

        ' Any command code other than the one in Comm.iditox discards an unfinished traverse.
        If Comm.idito <> Comm.iditox Then iarean = 0
        For j = 1 To MDAT
            Comm.ipt(j) = Comm.data(j)
        Next

        If iarean = 0 Then
            ' Slot 21 is zeroed on a fresh traverse so that a scan reaching it finds an end
            ' marker.
            Comm.ipt(21) = 0
            iarean = 1

            ip1 = Comm.ipt(1)
            ip = Comm.ipt(2)

            ' Codes 27 and 28 print one row per leg, with azimuth or bearing respectively; code 26
            ' prints only the totals.
            If Comm.idito > 26 Then
                PrintLine(Comm.mout, "  From    To        Distance     Direction        North Coord.      East Coord.")
            End If

            Comm.area = 0

            ipA = ip1
            ipB = ip
            i = 3

            recall(ipA, ypA, xpA)
            recall(ipB, ypB, xpB)
            ' A failed recall resets iarean so the next call starts a new traverse.
            If Comm.ierrsw <> 0 Then
                iarean = 0
                Exit Sub
            End If
        Else : i = 1
            ' On a continued call the new list starts at slot 1, while A and B carry over in the
            ' Static variables from the previous call.
            GoTo lblarea3
        End If

lblarea1:
        distaz(ipA, ipB, dtot, az)
        If Comm.idito = 27 Then
            PrintLine(Comm.mout, ifmt(ipA, 6) + ifmt(ipB, 6) + xfmt(dtot, 16, 4) + "  az=" + az2prt(az, 0) + xfmt(ypB, 17, 4) + xfmt(xpB, 17, 4))
        End If
        If Comm.idito = 28 Then
            PrintLine(Comm.mout, ifmt(ipA, 6) + ifmt(ipB, 6) + xfmt(dtot, 16, 4) + "  " + az2brp(az, 1) + xfmt(ypB, 17, 4) + xfmt(xpB, 17, 4))
        End If

lblarea3:
        ipC = Comm.ipt(i)
        If ipC = 0 Then Exit Sub     'zero marks end of list
        recall(ipC, ypC, xpC)
        If Comm.ierrsw <> 0 Then
            iarean = 0
            Exit Sub
        Else
            ' Triangle N0 E0, N0 E10, N10 E0, closed back to the first point: the terms are
            ' 0.5·10·(10−0) = 50, then 0 and 0, giving area 50.
            Comm.area = Comm.area + 0.5 * xpB * (ypC - ypA)
            ' Once the closing term is added, control falls through to the totals.
            If iarean <> 0 Then
                ipA = ipB
                ipB = ipC
                ypA = ypB
                ypB = ypC
                xpA = xpB
                xpB = xpC
                i = i + 1

                If ipB = ip1 Then 'If ip1 is reached, this is the end.
                    iarean = 0
                    ' Placing the second point after the closing point supplies the next
                    ' coordinate for the final term at ip1, which the sum needs to be complete.
                    Comm.ipt(i) = ip

                End If
                GoTo lblarea1
            End If
            ' Taking the absolute value makes the result independent of whether the traverse runs
            ' clockwise or counterclockwise.
            Comm.area = Math.Abs(Comm.area)
            ' 43560 square feet to the acre. In metric mode, sm2sf converts this square-metre
            ' quotient into acres, and dividing by 10000 gives hectares.
            Dim areaac As Double = Comm.area / 43560
            Comm.tarea = Comm.tarea + Comm.area
            If (Comm.metric = 1) Then
                'metric
                Dim areasf As Double = sm2sf(Comm.area)
                areaac = sm2sf(areaac)
                Dim areah As Double = Comm.area / 10000
                PrintLine(Comm.mout, "   Area=" + xfmt(Comm.area, 16, 4) + " sq. m. =" + xfmt(areah, 14, 6) + " hectares")
                PrintLine(Comm.mout, "   Area=" + xfmt(areasf, 16, 4) + " sq.ft. =" + xfmt(areaac, 14, 6) + " acres")
            Else
                'US Customary
                PrintLine(Comm.mout, "   Area=" + xfmt(Comm.area, 16, 4) + " sq.ft. =" + xfmt(areaac, 14, 6) + " acres")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Intersects two lines and stores the crossing as ip5. Code 19 gives each line as two points.
    ''' Codes 20 and 21 give a point and a direction, and a second point 10 units away is made in
    ''' IWK1 or IWK2, so every case reaches isect with four points.
    ''' </summary>
    Sub inter()
        Dim dudif As Double, ip1 As Integer, ip2 As Integer, ip3 As Integer, ip4 As Integer, ip5 As Integer, irot As Integer, irot2 As Integer
        Dim tol As Double, w As Double
        Dim az1 As Double, az2 As Double
        Dim deg1 As Double, min1 As Double, sec1 As Double, deg2 As Double, min2 As Double, sec2 As Double
        Select Case Comm.idito
            Case 19    'Intersection (brgs, pts)
                ip5 = Comm.data(1)
                ip1 = Comm.data(2)
                ip2 = Comm.data(3)
                ip3 = Comm.data(4)
                ip4 = Comm.data(5)
                tol = Convert(Comm.data(6))

                distaz(ip1, ip2, w, az1)
                distaz(ip3, ip4, w, az2)
                If Comm.ierrsw <> 0 Then
                    Exit Sub
                End If
            Case 20    'Intersection (2 pts & 2 brgs)
                ip5 = Comm.data(1)
                ip1 = Comm.data(2)
                deg1 = Comm.data(3)
                min1 = Comm.data(4)
                sec1 = Comm.data(5)
                ip3 = Comm.data(6)
                deg2 = Comm.data(7)
                min2 = Comm.data(8)
                sec2 = Comm.data(9)
                tol = Convert(Comm.data(10))
                ' The south flag turns both degree values half a circle, just as in locat and arc.
                If Comm.south = 1 Then
                    deg1 = dmod(deg1 + 180, 360)
                    deg2 = dmod(deg2 + 180, 360)
                End If
            Case 21    'Intersection (pt & brg, pt & brg)
                ip5 = Comm.data(1)
                ip1 = Comm.data(2)
                irot = Comm.data(3)
                deg1 = Comm.data(4)
                min1 = Comm.data(5)
                sec1 = Comm.data(6)
                ip3 = Comm.data(7)
                irot2 = Comm.data(8)
                deg2 = Comm.data(9)
                min2 = Comm.data(10)
                sec2 = Comm.data(11)
                tol = Convert(Comm.data(12))
        End Select
        If Comm.idito <> 19 Then
            radian(deg1, min1, sec1, az1)
            radian(deg2, min2, sec2, az2)
            If Comm.idito = 21 Then
                brtoaz(irot, az1)
                brtoaz(irot2, az2)
            End If
            If Comm.ierrsw <> 0 Then
                Exit Sub
            End If

            ip2 = IWK1
            findpt(ip1, ip2, 10.0#, az1)
            ip4 = IWK2
            findpt(ip3, ip4, 10.0#, az2)
            If Comm.ierrsw <> 0 Then
                Exit Sub
            End If
        End If

        '    ----------INTERSECTION COMMANDS----------
        dudif = Math.Abs(az1 - az2)
        ' Folds the azimuth difference into the acute crossing angle. For example 10 and 350
        ' degrees differ by 340, which becomes 160 and then 20.
        If dudif > pi Then
            dudif = dudif - pi
        End If
        If dudif > pi / 2 Then
            dudif = pi - dudif
        End If
        ' Lines within 0.000001 radians of parallel have no usable crossing.
        If dudif < 0.000001 Then
            Comm.ierrsw = 1
            PrintLine(Comm.mout, "   ** ERROR ** No intersection of lines possible")
            Exit Sub
        End If
        ' A zero tolerance defaults to 0.01745 radians, about one degree.
        If tol = 0 Then
            tol = 0.01745
        End If
        ' A shallow crossing only warns; the intersection is still computed.
        If dudif < tol Then
            PrintLine(Comm.mout, "   Warning...Angle less than tol")
            PrintLine(Comm.mout, "   Intersection angle=" + xfmt(dudif, 8, 5) + "  tol=" + xfmt(tol, 8, 5) + " radians")
        End If
        ' isect crosses line ip1–ip2 with line ip3–ip4 and stores the result as ip5.
        isect(ip1, ip2, ip3, ip4, ip5)

        If Comm.ierrsw = 1 Then
            PrintLine(Comm.mout, "no intersection")
            Exit Sub
        End If
        printp(ip5)
        If Comm.idito = 19 Then
            autop1("PLT", ip1, ip2, 0)
            autop1("PLT", ip3, ip5, ip4)
        Else
            autop1("PLT", ip1, ip5, 0)
            autop1("PLT", ip3, ip5, 0)
        End If
    End Sub
    Sub inver()
        'Purpose--To calculate the distance and azimuth from initial to
        '           terminal point.
        Dim ip4 As Integer = Comm.data(1)
        Dim ip5 As Integer = Comm.data(2)
        Dim dt As Double, az As Double

        distaz(ip4, ip5, dt, az)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If

        ' Code 16 prints an azimuth and code 17 a bearing. The distance shows Comm.numdecimals
        ' places in a field ten wider.
        If Comm.idito = 16 Then
            PrintLine(Comm.mout, "   Pt. " + ifmt(ip4, 5) + " to pt. " + ifmt(ip5, 5) + " dist=" + xfmt(dt, Comm.numdecimals + 10, Comm.numdecimals) + "    az=" + az2prt(az, 1))
        End If
        If Comm.idito = 17 Then
            PrintLine(Comm.mout, "   Pt. " + ifmt(ip4, 5) + " to pt. " + ifmt(ip5, 5) + " dist=" + xfmt(dt, Comm.numdecimals + 10, Comm.numdecimals) + "    br= " + az2brp(az, 2))
        End If
    End Sub


    '  LOCATION PROGRAM --               LOCATIONS:
    '     CALCULATE A POINT FROM OTHER POINTS,
    '     A DISTANCE AND A DIRECTION.

    Sub locat()
        '------------------------------------------------------------------
        'Commands: LOCATE
        '          LOCATB
        '          LOCAT[BC]B
        '------------------------------------------------------------------

        Dim va As Integer, vd As Integer, jquad As Integer, ip5 As Integer
        Dim d2 As Double, d4 As Double, az As Double, y As Double, z As Double, dist As Double
        Dim w As Double, x As Double

        ' Code 11: direction from degrees, minutes and seconds, with the south flip applied to the
        ' degrees.
        If Comm.idito = 11 Then
            va = Comm.data(1)
            vd = Comm.data(2)
            dist = Convert(Comm.data(3))
            y = Comm.data(4)
            If Comm.south = 1 Then
                y = dmod(y + 180, 360)
            End If
            z = Comm.data(5)
            w = Comm.data(6)
            radian(y, z, w, az)
        End If

        ' Code 12: the angle is turned into an azimuth by the quadrant or rotation code jquad.
        If Comm.idito = 12 Then
            va = Comm.data(1)
            vd = Comm.data(2)
            dist = Convert(Comm.data(3))
            jquad = Comm.data(4)
            y = Comm.data(5)
            z = Comm.data(6)
            w = Comm.data(7)
            radian(y, z, w, az)
            brtoaz(jquad, az)
        End If

        ' x is the extra turn added below: none for code 13, half a circle for code 14.
        If Comm.idito = 13 Then
            x = 0
        End If
        If Comm.idito = 14 Then
            x = pi
        End If

        ' Here the direction is that of va→ip5 plus the given angle, plus pi for code 14. The
        ' distance from distaz is discarded, and dist is replaced by the input length.
        If Comm.idito = 13 Or Comm.idito = 14 Then
            ' The slot order differs from codes 11 and 12: slot 1 is the reference point, slot 2
            ' the origin, slot 3 the new point, and slot 4 the length. For example, with va→ip5 at
            ' 45 degrees and an angle of 30, code 13 gives 75 degrees and code 14 gives 255.
            va = Comm.data(2)
            ip5 = Comm.data(1)
            distaz(va, ip5, dist, d2)
            If Comm.ierrsw <> 0 Then
                Exit Sub
            End If
            y = Comm.data(5)
            z = Comm.data(6)
            w = Comm.data(7)
            radian(y, z, w, d4)
            az = d4 + d2 + x
            vd = Comm.data(3)
            dist = Convert(Comm.data(4))
        End If

        ' Code 15 keeps only the direction from va to ip5 and replaces the distance with the
        ' length in slot 4.
        If Comm.idito = 15 Then
            va = Comm.data(1)
            ip5 = Comm.data(2)
            distaz(va, ip5, dist, az)
            If Comm.ierrsw <> 0 Then
                Exit Sub
            End If
            vd = Comm.data(3)
            dist = Convert(Comm.data(4))
        End If


        ' Every code ends here, creating vd at dist along az from va.
        findpt(va, vd, dist, az)

        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        printp(vd)
        If Comm.autoplotflag < 0 Then
            Exit Sub
        End If
        autop1("PLT", va, vd, 0)
    End Sub
    Sub pln()
        '----------------------------------------------------------------------------------
        'commands: PLN
        '
        ' This locates two points along a perpendicular to the line from
        ' point 1 to point 2.
        '
        ' Input:
        '  ip1, ip2  - Point numbers defining line.
        '  iv1 - point on the perpendicular through point 1.
        '  width     - Distance
        '  iv2 - point on the perpendicular through point 2.
        '----------------------------------------------------------------------------------
        Dim ip1 As Integer = Comm.data(1)
        Dim ip2 As Integer = Comm.data(2)
        Dim width As Double = Convert(Comm.data(3))
        Dim iv1 As Integer = Comm.data(4)
        Dim iv2 As Integer = Comm.data(5)
        Dim dist As Double
        Dim az As Double

        distaz(ip1, ip2, dist, az)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        ' Both offsets use the same perpendicular, so iv1 and iv2 lie on one side and iv1–iv2 runs
        ' parallel to ip1–ip2 at the given width.
        Dim az2 As Double = az + pi / 2

        findpt(ip1, iv1, width, az2)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        printp(iv1)

        findpt(ip2, iv2, width, az2)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        printp(iv2)

        If Comm.autoplotflag < 0 Then
            Exit Sub
        End If
        autop1("PLT", iv1, iv2, 0)

    End Sub
    ''' <summary>
    ''' Reports the area, arc length, chord, central angle and tangent length of the circular
    ''' segment between PC ipc and PT ip. When slot 4 is not 1, slot 3 is the centre point number;
    ''' when it is 1, slot 3 is the radius. A negative slot 3 selects the major segment. Codes 30
    ''' and 31 then add the segment to or subtract it from the running area.
    ''' </summary>
    Sub segm()
        '----------------------------------------------------------------------------------
        'commands: SEGA
        '          SEGC
        '
        '----------------------------------------------------------------------------------
        Dim qrad As Double, chord As Double, dt As Double, az As Double
        Dim qa As Double, theta As Double, arclen As Double, qdif As Double
        Dim i As Integer = 0
        Dim j As Integer = 0
        If Comm.data(3) < 0 Then
            j = -1
        End If
        Dim ipc As Integer = Comm.data(1)
        Dim ipd As Integer
        ' i records a radius mismatch. The results are still printed and ierrsw is set only at the
        ' end.
        Dim ip As Integer = Comm.data(2)

        If Comm.data(4) <> 1 Then
            ipd = Math.Abs(CInt(Comm.data(3)))
            distaz(ipc, ipd, dt, az)    '...  find angle and dist
            If Comm.ierrsw <> 0 Then
                Exit Sub
            End If
            PrintLine(Comm.mout, "   PC to center     distance =" + xfmt(dt, 16, 4) + "     bearing = " + az2brp(az, 1))


            distaz(ipd, ip, qdif, qa)   '...find angle and distance from other
            If Comm.ierrsw <> 0 Then
                Exit Sub
            End If
            PrintLine(Comm.mout, "   Center to PT     distance =" + xfmt(qdif, 16, 4) + "     bearing = " + az2brp(qa, 1))
            ' The two measured radii must agree to within 0.0005, or the mismatch is reported.
            qrad = (dt + qdif) / 2  'this is the average of the radii.
            If Math.Abs(dt - qdif) > 0.0005 Then
                PrintLine(Comm.mout, "   ** ERROR ** Diff. in radii greater than 0.0005")
                i = 1
            End If
        Else : qrad = Convert(Math.Abs(Comm.data(3)))
        End If

        distaz(ipc, ip, chord, az)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        ' A chord within 1e-8 of the diameter is snapped to an exact semicircle, so Asin never
        ' receives a value just above 1.
        If Math.Abs(chord - 2 * qrad) < 0.00000001 Then
            qrad = 0.5 * chord
            chord = qrad * 2
        End If

        If chord > 2 * qrad Then
            PrintLine(Comm.mout, "   ** ERROR ** Distance between 2 points is greater than 2*radius")
            Comm.ierrsw = 1
            Exit Sub
        End If

        ' Central angle from the chord. For radius 10 and chord 10: theta = 2·asin(0.5) = 60
        ' degrees, arc 10.472, area 100·(1.0472 − 0.8660)/2 ≈ 9.059, and tangent length 10·tan 30°
        ' ≈ 5.774.
        theta = 2 * Math.Asin(chord / (2 * qrad))

        arclen = qrad * theta
        Dim area As Double = qrad * qrad * (theta - Math.Sin(theta)) / 2
        ' Near a theta of 180 degs. the tangent length is a very large number.
        Dim tlrad As Double = 0.5 * theta
        ' A placeholder length used when the half angle is within 0.000001 of a right angle, where
        ' the tangent has no finite value.
        Dim tl As Double = 99999999999.9999
        If Math.Abs(pi / 2 - tlrad) > 0.000001 Then
            tl = qrad * Math.Sin(tlrad) / Math.Cos(tlrad)
        End If
        ' Major segment: the complement of the circle, so for the example above the area is
        ' 314.159 − 9.059 = 305.100 and the arc is 62.832 − 10.472 = 52.360.
        If j <> 0 Then
            area = pi * qrad * qrad - area
            arclen = (2 * pi) * qrad - arclen
        End If
        Dim areaac As Double = area / 43560

        If Comm.metric = 1 Then
            'metric
            areaac = sm2sf(areaac)
            Dim areah As Double = area / 10000
            PrintLine(Comm.mout, "   Area of segment =" + xfmt(area, 16, 4) + " sq. m. =" + xfmt(areah, 14, 6) + " hectares")
            PrintLine(Comm.mout, "                                            =" + xfmt(areaac, 14, 6) + " acres")
        Else
            'US Customary
            PrintLine(Comm.mout, "   Area of segment =" + xfmt(area, 16, 4) + " sq.ft. =" + xfmt(areaac, 14, 6) + " acres")
        End If
        PrintLine(Comm.mout, "   Arc length =" + xfmt(arclen, 16, 4) + "   chord length =" + xfmt(chord, 16, 4))
        PrintLine(Comm.mout, "   Chord bearing = " + az2brp(az, 1))
        ' The printed angle is also complemented, but only after the tangent length was taken from
        ' the minor angle.
        If j = -1 Then
            theta = 2 * pi - theta
        End If

        PrintLine(Comm.mout, "   Angle =" + az2prt(theta, 1) + "       tangent length =" + xfmt(tl, 16, 4))

        ' Code 29 only reports and leaves Comm.area unchanged.
        If Comm.idito = 29 Then      ' Segment area only, exit.
            If i = 1 Then Comm.ierrsw = 1
            Exit Sub
        End If

        '    ..........Calculate area by segments of circle.
        If Comm.idito = 31 Then
            ' Code 31 subtracts the segment and code 30 adds it, on top of whatever Comm.area
            ' holds from the previous area command.
            area = -area
        End If
        Comm.tarea = Comm.tarea + area
        Comm.area = Comm.area + area
        areaac = Comm.area / 43560
        If Comm.metric = 1 Then
            'metric
            areaac = sm2sf(areaac)
            Dim areah As Double = Comm.area / 10000
            PrintLine(Comm.mout, "   Area=" + xfmt(Comm.area, 16, 4) + " sq. m. " + xfmt(areah, 15, 6) + " hectares or" + xfmt(areaac, 15, 6) + " acres")
        Else
            'US Customary
            PrintLine(Comm.mout, "   Area=" + xfmt(Comm.area, 16, 4) + " sq.ft. " + xfmt(areaac, 15, 6) + " acres")
        End If

        If i = 1 Then
            Comm.ierrsw = 1
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Finds the tangent line between the circle about ipc of radius r0 (touch point iv0) and the
    ''' circle about l of radius rs (touch point iv1). delx2 (±1) picks the side, and rn selects
    ''' tangents that do not cross the line of centres (1) or tangents that cross between the
    ''' circles (−1).
    ''' </summary>
    Sub tang()
        Dim km0 As Double, lv As Double, mw As Double
        Dim dist As Double, az0 As Double, ls As Double, azs As Double

        Dim l As Integer, iv0 As Integer, ipc As Integer, iv1 As Integer, ipd As Integer
        Dim r0 As Double, d0 As Double, rs As Double, delx2 As Double, rn As Double

        iv0 = Comm.data(1)
        ipc = Comm.data(2)
        r0 = Convert(Comm.data(3))
        iv1 = Comm.data(4)
        l = Comm.data(5)
        rs = Convert(Comm.data(6))
        delx2 = Comm.data(7)
        rn = Comm.data(8)
        If Math.Abs(delx2) <> 1 Then
            PrintLine(Comm.mout, "   ** ERROR ** Sign not = 1 or -1")
            Comm.ierrsw = 1
            Exit Sub
        End If
        If Math.Abs(rn) <> 1 Then
            PrintLine(Comm.mout, "   ** ERROR ** Cross not = 1 or -1")
            Comm.ierrsw = 1
            Exit Sub
        End If
        ' Swaps centres, radii and touch points so that r0 is always the larger radius, using ipd
        ' as the temporary.
        If r0 < rs Then
            Dim rg As Double = r0
            r0 = rs
            rs = rg
            ipd = iv0
            iv0 = iv1
            iv1 = ipd
            ipd = ipc
            ipc = l
            l = ipd
        End If
        If rs <= 0.000001 Then
            PrintLine(Comm.mout, "   ** ERROR ** RS = zero")
            Comm.ierrsw = 1
            Exit Sub
        End If

        distaz(ipc, l, dist, d0)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If

        If rn = -1 Then GoTo lbltan10
        ' A non-crossing tangent needs neither circle to sit inside the other.
        If dist <= r0 - rs Then GoTo lbltan20
        ' With equal radii both touch points lie square to the line of centres.
        If r0 - rs <= 0.000001 Then
            az0 = d0 - pi / 2 * delx2
            mw = az0
            GoTo lbltan30
        End If
        ' lv is the distance from the smaller centre to where the tangent meets the line of
        ' centres, by similar triangles, and km0 is the angle there. For r0 3, rs 1 and dist 4: lv
        ' = 2, km0 = 30°, and with delx2 1 the azimuth is d0 − 60°.
        lv = rs * dist / (r0 - rs)
        km0 = Math.Asin(rs / lv)
        az0 = d0 + (km0 - pi / 2) * delx2
        mw = az0
        GoTo lbltan30

lbltan10:
        ' A crossing tangent needs the circles fully apart.
        If dist < r0 + rs Then GoTo lbltan20
        ' For r0 3, rs 1 and dist 8: lv = 2 and km0 = 30°. The smaller circle's radius points
        ' along d0 + 120° and the larger one's along the opposite azimuth, d0 − 60°.
        lv = dist * rs / (r0 + rs)
        km0 = Math.Asin(rs / lv)
        mw = d0 + (km0 + pi / 2) * delx2
        az0 = mw + pi

lbltan30:
        findpt(ipc, iv0, r0, az0)

        findpt(l, iv1, rs, mw)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        printp(iv0)
        printp(iv1)
        ' Reports the length and azimuth of the tangent segment itself.
        distaz(iv0, iv1, ls, azs)
        If Comm.ierrsw <> 0 Then
            Exit Sub
        End If
        PrintLine(Comm.mout, "   From pt. " + ifmt(iv0, 5) + " to pt. " + ifmt(iv1, 5) + " dist=" + xfmt(ls, 16, 4) + " az=" + az2prt(azs, 1))

        Exit Sub

' Shared failure for a circle inside the other or for overlapping circles.
lbltan20:
        PrintLine(Comm.mout, "   ** ERROR ** No tangent possible")
        Comm.ierrsw = 1
        Exit Sub
    End Sub

End Module
