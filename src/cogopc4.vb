Module cogopc4
    '     Angles, arc points, centres, report layout, area bookkeeping, lots and mode switches

    'CALL4 calls the following subroutines and functions:
    Sub call4()
        Select Case comm.idito
            Case 62 'Angle k-j-n, read and printed by angle1
                angle1(0, 0, 0)
            Case 63 'Point at an arc length along a circle
                arcpt()
            Case 64 'Eject: a form feed in the report
                PrintLine(comm.mout, Chr(12))
            Case 65 'Carriage return: n blank lines
                Dim n As Integer = CInt(comm.data(1))
                If n < 1 Then n = 1
                For i As Integer = 1 To n
                    PrintLine(comm.mout, "")
                Next
            Case 66 'Area store: an area is typed in square units
                Dim a As Double = comm.data(1) * convert(1) * convert(1)
                comm.area = a
                comm.tarea = comm.tarea + a
                prtarea("Area", a)
            Case 67 'Multiply area; the total changes by the difference
                Dim a As Double = comm.area * comm.data(1)
                comm.tarea = comm.tarea + a - comm.area
                comm.area = a
                prtarea("Area", a)
            Case 68 'Total area since the last TOA
                prtarea("Total area", comm.tarea)
                comm.tarea = 0
            Case 69 'Lots
                lots()
            Case 70 'Centre of a circle through two points
                center()
            Case 71 'MicroStation user command file, opened once per run
                If comm.file8 = 0 Then
                    Dim s As String = comm.savefilename
                    Dim iperiod As Integer = InStrRev(s, ".")
                    If (iperiod) Then s = Left(s, iperiod - 1)
                    comm.file8 = FreeFile()
                    FileOpen(comm.file8, s & ".ucm", OpenMode.Output, OpenAccess.Write)
                End If
            Case 72 'Parcel description
                parcel()
            Case 73 'Typed azimuths are south azimuths
                comm.south = 1
            Case 74
                comm.south = 0
            Case 75
                comm.metric = 1
            Case 76 'English input, metric storage
                comm.e2m = 1
                comm.metric = 1
            Case 77 'Metric input, English storage
                comm.e2m = 2
                comm.metric = 0
        End Select
    End Sub

    Sub prtarea(ByVal lable As String, ByVal area As Double)
        ' Prints an area as AREA does: square feet and acres, or square metres and hectares plus
        ' the English figures.
        Dim areaac As Double = area / 43560
        If (comm.metric = 1) Then
            PrintLine(comm.mout, "   " & lable & "=" & xfmt(area, 16, 4) & " sq. m. =" & xfmt(area / 10000, 14, 6) & " hectares")
            PrintLine(comm.mout, "   " & lable & "=" & xfmt(sm2sf(area), 16, 4) & " sq.ft. =" & xfmt(sm2sf(areaac), 14, 6) & " acres")
        Else
            PrintLine(comm.mout, "   " & lable & "=" & xfmt(area, 16, 4) & " sq.ft. =" & xfmt(areaac, 14, 6) & " acres")
        End If
    End Sub

    Sub arcpt()
        ' ARC new centre start arclen: positive arc lengths run clockwise.
        Dim inew As Integer = comm.data(1)
        Dim ic As Integer = comm.data(2)
        Dim ist As Integer = comm.data(3)
        Dim s As Double = convert(comm.data(4))
        Dim r, az As Double

        distaz(ic, ist, r, az)
        If comm.ierrsw <> 0 Then Return
        If r < 0.00005 Then
            PrintLine(comm.mout, "   ** ERROR ** Points " & CStr(ic) & " and " & CStr(ist) & " coincide")
            comm.ierrsw = 1
            Return
        End If
        findpt(ic, inew, r, az + s / r)
        If comm.ierrsw <> 0 Then Return
        printp(inew)
        PrintLine(comm.mout, "   Center " & ifmt(ic, 5) & "   radius=" & xfmt(r, 16, 4) & "   arc=" & xfmt(s, 16, 4))
        If s < 0 Then ic = -ic
        autop1("PLC", ist, inew, ic)
    End Sub

    Sub center()
        ' CEN new p1 p2 R: the centre lies right of p1-p2 for a positive R, left for a negative.
        Dim inew As Integer = comm.data(1)
        Dim ip1 As Integer = comm.data(2)
        Dim ip2 As Integer = comm.data(3)
        Dim r As Double = convert(comm.data(4))
        Dim chord, az As Double

        distaz(ip1, ip2, chord, az)
        If comm.ierrsw <> 0 Then Return
        ' As in segm, a chord within 1e-8 of the diameter is the diameter.
        If Math.Abs(chord - 2 * Math.Abs(r)) < 0.00000001 Then chord = 2 * Math.Abs(r)
        If chord > 2 * Math.Abs(r) Then
            PrintLine(comm.mout, "   ** ERROR ** Distance between 2 points is greater than 2*radius")
            comm.ierrsw = 1
            Return
        End If
        findpt(ip1, IWK1, chord / 2, az)
        findpt(IWK1, inew, Math.Sqrt(r * r - chord * chord / 4), az + Math.Sign(r) * HFPI)
        If comm.ierrsw <> 0 Then Return
        printp(inew)
    End Sub

    Sub lots()
        ' LOT p1 p2 ... P c ... p1 over one or more lines. It closes when a boundary point repeats;
        ' the next numeric line then starts the next lot.
        Static lines(501) As Integer
        Static ict As Integer
        Dim n, k, ip, ic As Integer
        Dim dist, az, r1, r2, a1, a2, area As Double

        If comm.idito <> comm.iditox Then ict = 0
        For n = 1 To comm.ndata
            If comm.data(n) = 0 Then Continue For
            ict = ict + 1
            If ict > MAXPTS_PARCEL Then
                PrintLine(comm.mout, "   ** ERROR ** Too many points - " & CStr(MAXPTS_PARCEL) & " max")
                GoTo lotserr
            End If
            comm.ipt(ict) = comm.data(n)
            lines(ict) = comm.lim(n)
            If lines(ict) <> 0 Then Continue For
            For k = 1 To ict - 1
                If comm.ipt(k) = comm.ipt(ict) And lines(k) = 0 Then GoTo lotclosed
            Next
        Next
        Return

lotclosed:
        ' Points before the first occurrence of the repeated point are dropped.
        If k > 1 Then
            For n = k To ict
                comm.ipt(n - k + 1) = comm.ipt(n)
                lines(n - k + 1) = lines(n)
            Next
            ict = ict - k + 1
        End If
        For k = 2 To ict
            If lines(k - 1) <> 0 And lines(k) <> 0 Then
                PrintLine(comm.mout, "   ** ERROR ** Center points " & CStr(comm.ipt(k - 1)) & " and " & CStr(comm.ipt(k)) & " are adjacent")
                GoTo lotserr
            End If
        Next
        PrintLine(comm.mout, "  From    To        Distance     Bearing")
        ip = comm.ipt(1)
        For k = 2 To ict
            If lines(k) <> 0 Then Continue For
            distaz(ip, comm.ipt(k), dist, az)
            If comm.ierrsw <> 0 Then GoTo lotserr
            PrintLine(comm.mout, ifmt(ip, 6) & ifmt(comm.ipt(k), 6) & xfmt(dist, 16, 4) & "  " & az2brp(az, 1))
            If lines(k - 1) <> 0 Then
                ic = comm.ipt(k - 1)
                distaz(ic, ip, r1, a1)
                distaz(ic, comm.ipt(k), r2, a2)
                If comm.ierrsw <> 0 Then GoTo lotserr
                If badradii(r1, r2) Then GoTo lotserr
                a1 = Math.Abs(a1 - a2)
                If a1 > PI Then a1 = TWOPI - a1
                If lines(k - 1) < 0 Then a1 = TWOPI - a1
                PrintLine(comm.mout, "   Arc center " & ifmt(ic, 5) & "   radius=" & xfmt((r1 + r2) / 2, 16, 4) & "   length=" & xfmt(a1 * (r1 + r2) / 2, 16, 4))
            End If
            ip = comm.ipt(k)
        Next
        area = lot2(ict, lines)
        comm.area = area
        comm.tarea = comm.tarea + area
        prtarea("Area", area)
        ict = 0
        Return

lotserr:
        comm.ierrsw = 1
        ict = 0
    End Sub

    Public Function lot2(ByVal n As Integer, ByVal lines() As Integer) As Double
        ' Area of the closed boundary ipt(1..n), ipt(n) = ipt(1): the polygon of its boundary
        ' points plus, at each circle centre, the segment beyond the chord (P) or less it (M).
        ' A negative flag marks an arc over 180 degrees. It prints nothing, as parcel buffers text.
        Dim k, ia As Integer
        Dim y1, x1, y2, x2, y0, x0, area, segs, r1, r2, a1, a2, theta, r As Double

        ia = comm.ipt(1)
        recall(ia, y0, x0)
        For k = 2 To n
            If lines(k) <> 0 Then
                distaz(comm.ipt(k), comm.ipt(k - 1), r1, a1)
                distaz(comm.ipt(k), comm.ipt(k + 1), r2, a2)
                theta = Math.Abs(a1 - a2)
                If theta > PI Then theta = TWOPI - theta
                If lines(k) < 0 Then theta = TWOPI - theta
                r = (r1 + r2) / 2
                If Math.Abs(lines(k)) = 5 Then
                    segs = segs - r * r * (theta - Math.Sin(theta)) / 2
                Else
                    segs = segs + r * r * (theta - Math.Sin(theta)) / 2
                End If
                Continue For
            End If
            ' Shoelace over the boundary points, taken relative to the first so that large state
            ' plane values keep their digits.
            recall(ia, y1, x1)
            recall(comm.ipt(k), y2, x2)
            area = area + 0.5 * ((x1 - x0) * (y2 - y0) - (x2 - x0) * (y1 - y0))
            ia = comm.ipt(k)
        Next
        Return Math.Abs(area) + segs
    End Function

End Module
