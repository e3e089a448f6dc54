Module cogopc6

    Private fscb As Double

    '''''parcel_station = station, parcel_filename = file name, parcel_projno = project number (with comma after)
    '''''parcel_parcelnum = parcel number
    Private parcel_parcelnum As String
    Private parcel_projno As String
    Private parcel_station As String
    Private parcel_filename As String
    Private parcel_owner As String
    Private parcel_section As String
    Private parcel_sheet As String

    ''''''' parcel_RR_flag, parcel_RR_station, parcel_RR_company, parcel_RR_map
    Private parcel_RR_flag As Boolean
    Private parcel_RR_station As String
    Private parcel_RR_company As String
    Private parcel_RR_map As String
    Private parcel_RR_point As Integer

    Sub parcel()

        Dim iorderdo As String = "X"   ' default click order
        Dim iorderdi As String = "X"

        ' Static so points gather across several data lines until the parcel closes. Index 0 is
        ' unused; 1..500 matches the 500-point limit.
        Static lines(501) As Integer    ' center point flag
        ' Set back to 1 whenever a parcel closes or fails, so the next call reads a fresh heading.
        Static first As Integer = 1   'first time flag set to 1 (to check if first occurance after opening file)
        Static bpt1 As Integer, bpt2 As Integer
        Static ict1 As Integer, ict2 As Integer

        Dim leftrite As String
        Dim ideg As Integer, isec As Integer, idir As Integer, imin As Integer
        Dim icc As Integer '' = 1 if curve segment, = 2 if these are the two last points (first is center)
        '                           = 0 otherwise

        Dim azin1 As Double, deldel As Double, azx1 As Double, az2 As Double, az3 As Double
        Dim dbrrc As Double, di1 As Double, dbrx As Double, c8 As Double, c9 As Double
        Dim iright As Double
        Dim yref2 As Double, xref2 As Double, y1 As Double, x1 As Double
        Dim kfile As Integer, khi As Integer
        Dim bearin2 As String, i1 As String

        Dim n As Integer, n1 As Integer, ndepth As Integer, k As Integer, nn As Integer
        Dim ist2 As Integer, idep1 As Integer, iprerr As Integer, idepth As Integer
        Dim mdc As Integer  ' mdc = 2 for feet, =3 for meters

        Dim dblarea2 As Double, arcd As Double, azchat As Double, daz As Double, aa2 As Double
        Dim dd5 As Double, halfang As Double, srad As Double, darea As Double, ss3 As Double
        Dim darec2 As Double, dblx2 As Double, sumdel As Double, arear As Double, hei As Double
        Dim darec3 As Double, yy1 As Double, xx1 As Double, rave As Double

        Dim locpt As Integer
        Dim ystr As String, xstr As String

        ''''''''''     things collected by reading input file
        ''''''    parcel_parcelnum, parcel_projno, parcel_station, parcel_filename
        ''''    parcel_projno and parcel_station include commas

        ndepth = 0
        ' mdc is also the decimal count passed to parnum: 2 places for feet, 3 for meters.
        If comm.metric = 1 Then mdc = 3 Else mdc = 2

        ' if the datum is not that last used, start a new parcel
        If comm.idito <> comm.iditox Then first = 1

        ' read the parcel heading lines if first pass
        If first = 1 Then Call parcel1()

        '' set all letters uppercase
        comm.inrec = UCase(comm.inrec)

        ' read the points of the parcel boundary
        Call decode()
        If comm.ierrsw <> 0 Then Exit Sub

        idep1 = 0
        iprerr = 0
        ist2 = 1

        '' initialize the needed variables if first pass
        If first = 1 Then
            first = 0
            bpt1 = comm.data(1)    ' bpt1 = the first point on the parcel
            bpt2 = comm.data(2)    ' bpt2 = the 2nd point on the parcel
            ict1 = 0
            ist2 = 1
            ict2 = 0
        End If

        ' increment the point counter for each point on the parcel record

        For n = ist2 To MDAT

            ''''''  skip the zero entries of the parcel record
            If comm.data(n) <> 0 Then
                ict1 = ict1 + 1
                If ict1 > MAXPTS_PARCEL Then GoTo parcel_toomany
                comm.ipt(ict1) = comm.data(n)
                lines(ict1) = comm.lim(n)   ' lines() is the curve flag (nonzero if a circle center point)

                ''''' see if this point has already occured
                If ict1 <= 2 Then GoTo parcel20

                ' The parcel closes when a boundary point, not a circle center, repeats. ict2 is
                ' the index of its first occurrence. Points before ict2 form the lead-in from the
                ' centerline tie to the point of beginning.
                For locpt = 1 To ict1 - 1
                    If comm.ipt(locpt) = comm.ipt(ict1) And lines(locpt) = 0 And lines(ict1) = 0 Then
                        ict2 = locpt
                        bpt2 = comm.ipt(locpt)
                        GoTo parcel10
                    End If
                Next
            End If

parcel20:
        Next

        ' the parcel is not closed yet, wait for the next data line
        GoTo parcel_end

        ''''''''''''''''''''''''''''''''''''''

        '' The parcels polygon is now in memory array
        '    comm.ipt(), points are comm.ipt(1), comm.ipt(2) .....comm.ipt(ict1)

parcel10:
        first = 1

        ''' recall the points of the parcel
        For n = 1 To ict1
            ' Every point is recalled before anything is written, so a missing point stops the
            ' parcel before output starts.
            Call recall(comm.ipt(n), xref2, yref2)
        Next
        If comm.ierrsw <> 0 Then Exit Sub

        ' check that no two adjoining points are both circle center points
        For k = 2 To ict1

            nn = k - 1
            n1 = comm.ipt(k)

            ' Each arc needs a boundary point on both sides of its center, so two adjacent centers
            ' cannot form a curve.
            If lines(nn) <> 0 And lines(k) <> 0 Then
                GoTo parcel_badloop ' if two adjoining points are both circle center points
            End If

        Next

        ' An arc must start at a boundary point, so the list cannot open with a center.
        If lines(1) <> 0 Then
            '' first point is a center point of an arc segment (not allowed)
            PrintLine(comm.mout, "   ** ERROR ** First point is a center point")
            GoTo parcelerr
        End If

        If comm.ipt(1) = comm.ipt(2) Then ict2 = 2
        first = 1

        '' write out the start of the parcel record
        Call parcel2()

        parout("with state plane coordinates of")

        ' Numbers up to 10000 index st.iptr directly. Higher numbers are found by scanning
        ' st.ipthi from index 1, since khi starts at 0.
        If comm.ipt(1) <= MAXPTS Then
            kfile = st.iptr(comm.ipt(1))
        Else
            '        ''''' if point number > 10000, find the number via looping until a match
            Do
                khi = khi + 1
                If st.ipthi(khi) = comm.ipt(1) Then kfile = st.iptrhi(khi)
            Loop While st.ipthi(khi) <> comm.ipt(1) And khi < MAXPTS
        End If

        ystr = st.ystore(kfile).ToString("F2") + ","
        parout(ystr)
        xstr = st.xstore(kfile).ToString("F2")
        parout(xstr)
        parout("in the appropriate zone,")

        ' ict2 = 1 means the boundary returns to the first point, so there is no lead-in to
        ' describe.
        If ict2 = 1 Or comm.ipt(1) = comm.ipt(2) Then
            If parcel_RR_flag Then
                parout("which is the point of beginning,")
                call parcel_rr2(1, mdc)
            Else
                parout("which is the point of beginning,")
            End If

            icc = 0
        Else
            '' print bearings and distances up to the point of beginning
            For locpt = 1 To ict2 - 1
                icc = 1
                parout("proceed")
                call distaz(comm.ipt(locpt), comm.ipt(locpt + 1), di1, azin1)
                If comm.ierrsw <> 0 Then
                    Exit Sub
                End If
                parout(format_parcel_bearing(azin1))
                parout("a distance of")
                call parnum(di1, mdc)
                call feetot()
                If locpt < ict2 - 1 Then
                    parout("to a point; thence ")
                Else
                    If parcel_RR_flag Then
                        parout("to the point of beginning.")
                        call parcel_rr2(2, mdc)
                        ' icc = 2 makes the next clause start with a capital "Thence" after the
                        ' full stop just written; icc = 1 gives lowercase.
                        icc = 2
                    Else
                        parout("to the point of beginning;")
                    End If
                End If
            Next
        End If

        ''''' proceed around rest of parcel

        bpt2 = comm.ipt(ict2)

        call recall(bpt2, xref2, yref2)
        If comm.ierrsw <> 0 Then Exit Sub

        comm.area = 0.0#

        sumdel = 0
        ndepth = 0
        For k = ict2 + 1 To ict1
            n1 = comm.ipt(k)
            If n1 = 0 Then GoTo parcel_end
            idepth = lines(k)

            call recall(n1, x1, y1)
            If comm.ierrsw <> 0 Then GoTo parcelerr
            ' A center point is not a boundary vertex. Its flag is kept in idir and its number in
            ' ndepth, and the arc is written when the following point arrives.
            If idepth <> 0 Then
                idir = idepth
                ndepth = n1
                xx1 = x1
                yy1 = y1
                GoTo parcel25
            End If

            ' plot segment if desired
            If comm.autoplotflag >= 0 Then call autop1("PLT", bpt2, n1, 0)

            ''''' if the last point was a center point, this is the end of a circular segment

            If ndepth <> 0 Then

                call distaz(bpt2, ndepth, c8, az2)
                call distaz(ndepth, n1, c9, az3)

                ' check that this point is equidistant from the center point
                If System.Math.Abs(c8 - c9) > 0.1 Then idep1 = 1

                '' segment chat is chord from last line(in segment) to this point
                azchat = az2 + pi
                If azchat > 2.0# * pi Then azchat = azchat - 2.0# * pi

                deldel = System.Math.Abs(azchat - az3)
                If deldel > pi Then deldel = 2.0# * pi - deldel

                iright = +1
                ' A center flag of plus or minus 5 makes this segment's area count negatively
                ' ("minus") in sumdel.
                If System.Math.Abs(idir) = 5 Then
                    iright = -1
                End If
                ''''' if idir is negative, set deldel to 2*pi - delt

                If idir < 0 Then deldel = 2.0 * pi - deldel

                ' Segment area is sector minus triangle, r²θ/2 − r²·sin(θ/2)·cos(θ/2). With r =
                ' 100 and θ = π/2 the sector is 7853.98, the triangle 5000.00 and the segment
                ' 2853.98.
                rave = 0.5 * (c8 + c9)
                srad = rave * rave * deldel * 0.5
                halfang = deldel * 0.5
                hei = rave * rave * System.Math.Sin(halfang) * System.Math.Cos(halfang)
                darea = srad - hei

                dblx2 = 999999.9999

                If pi - deldel > 0.00000001 Then

                    dblx2 = System.Math.Tan(halfang) * rave
                End If

                sumdel = sumdel + iright * darea
                call distaz(bpt2, n1, dbrrc, azx1)  'dbrrc is dist from last point to end pt

                ' A chord that lies clockwise of the center direction by less than pi puts the
                ' center on the left. For example, center due north and chord due east gives
                ' "left".
                leftrite = "right"
                daz = azx1 - az2
                If daz > 0.0# And daz < pi Then leftrite = "left"
                If daz < 0.0# - pi Then leftrite = "left"

                ''''' plot the arc, this includes the center point of the segment
                If comm.autoplotflag >= 0 Then
                    If leftrite = "right" Then call autop1("PLC", bpt2, n1, ndepth)
                    ' A negative center number tells the plotter the arc turns left.
                    If leftrite = "left" Then call autop1("PLC", bpt2, n1, -ndepth)
                End If

            End If

            'Measure area

            aa2 = 0.5 * (y1 - yref2) * (x1 + xref2)

            comm.area = comm.area + aa2

            If icc = 2 Then Call parout("Thence")
            If icc = 1 Then Call parout("thence")
            icc = 1

            call distaz(bpt2, n1, dbrx, azx1)

            If ndepth = 0 Then

                ''''' straight segment
                Call parout("proceed")
                bearin2 = pbearp(iorderdo, ideg, imin, isec, iorderdi)

                Call parout(format_parcel_bearing(azx1))

                Call parout("a distance of")
                Call parnum(dbrx, mdc)

                Call feetot()

                GoTo contin1
            End If

            ''' This is the END of a circular segment

            ''' display the segment radius, length and chord
            If idep1 = 1 Then PrintLine(comm.mout, " ** ERROR ** Point " + CStr(ndepth) + " is not a center point for points " + CStr(bpt2) + " and " + CStr(n1))
            If idep1 <> 0 Then iprerr = 1
            idep1 = 0

            i1 = "plus "
            If iright < 0.0# Then i1 = "minus"

            arcd = deldel * rave  '' arc length
            Call parout("proceed along a curve to the")
            Call parout(leftrite)
            Call parout("having a radius of")
            Call parnum(rave, mdc)

            If comm.metric = 1 Then
                Call parout("meters, whose length is")
            Else
                Call parout("feet, whose length is")
            End If

            Call parnum(arcd, mdc)
            Call feetot()

            Call parout("and whose chord length is")
            Call parnum(dbrx, mdc)
            Call feetot()
            Call parout("and bears")

            Call parout(format_parcel_bearing(azx1))

            ''''' clear the depth, go to next segment
            ndepth = 0

contin1:
            ' Returning to the point at ict2 closes the loop and ends the sentence.
            If n1 = comm.ipt(ict2) Then
                Call parout("to the point of beginning. ")
            Else
                Call parout("to a point and corner;")
            End If
            bpt2 = n1
            xref2 = x1
            yref2 = y1

            ' Clears the curve direction so the next arc gets its own flag.
            idir = 0

parcel25:
        Next

        ' done with all the points in the parcel
        first = 1

        comm.area = Math.Abs(comm.area)

        arear = sumdel + comm.area

        ''' move the closed polygon to the start of the arrays
        If ict2 > 1 Then
            n = 1
            For locpt = ict2 To ict1
                comm.ipt(n) = comm.ipt(locpt)
                lines(n) = lines(locpt)
                n = n + 1
            Next
            ict1 = ict1 - ict2 + 1
        End If

        ' This value, from lot2 over the shifted loop, replaces the sum above and is the area
        ' reported.
        arear = lot2(ict1, lines)   ' calculated area

        ' scale the area
        dblarea2 = comm.area / 43560

        darec2 = arear / 43560
        darec3 = sumdel / 43560
        If (comm.metric = 1) Then
            dblarea2 = sm2sf(dblarea2)
            darec2 = sm2sf(darec2)
            darec3 = sm2sf(darec3)
        End If

        Call parcel3()
        Call parout("and contains an area of")
        ' mdc - 1 decimals: 1 for feet, 2 for meters.
        Call parnum(arear, mdc - 1)
        Call parout("square")
        Call feetot()
        Call parout("or")
        If comm.metric = 1 Then
            ' 10000 square meters per hectare.
            dd5 = arear / 10000
            Call parnum(dd5, 4)
            Call parout("hectares")
            Call parout("or")
            '''''''  Put in smaller unit if area < 1 acre
            If darec2 < 1 Then
                ss3 = sm2sf(arear)
                Call parnum(ss3, 1)
                Call parout("square")
                Call parout("feet")
                Call parout("or")
            End If

        End If
        Call parnum(darec2, 3)
        Call parout("acres. ")

        Call parcel4()

        '''' end parcel stuff
        comm.idito = 5

        GoTo parcel_end

parcel_toomany:
        PrintLine(comm.mout, "   ** ERROR ** Too many points - " + CStr(MAXPTS_PARCEL) + " max)")
        GoTo parcelerr

parcel_badloop:
        PrintLine(comm.mout, "   ** ERROR ** Center points " + CStr(comm.ipt(nn)) + " and " + CStr(n1) + " are adjacent")

parcelerr:
        comm.ierrsw = 1
        comm.idito = 2

parcel_end:
        ' A center point that is not equidistant still lets the text be written, but the run is
        ' flagged as failed.
        If iprerr = 1 Then comm.ierrsw = 1

    End Sub


    Sub parcel1()

        Dim parcel_list() As String = split2(comm.inrec)
        Dim parcel_n As Integer = UBound(parcel_list)

        ' parcel_n is the last index, so at least 4 words are needed, or 5 when the first two words
        ' are RR PARCEL. AndAlso binds tighter than OrElse.
        If (parcel_n < 3 OrElse parcel_n < 4 AndAlso UCase(parcel_list(0)) = "RR" AndAlso UCase(parcel_list(1)) = "PARCEL") Then
            parcel_error("Invalid Parcel Command")
            Exit Sub
        End If

        Dim i1_parcel, i3_parcel, i4_parcel, i5_parcel As Integer

        If (UCase(parcel_list(0)) = "RR") And (UCase(parcel_list(1)) = "PARCEL") Then
            '''''' first case: rr parcel n project    .  .  .  .
            i4_parcel = 2
            i5_parcel = 3
            parcel_RR_flag = True
        ElseIf (UCase(parcel_list(0)) = "RR") And (UCase(parcel_list(1)) <> "PARCEL") Then
            '''''' second case: rr n project   (so there is no "parcel" keyword)
            i4_parcel = 1
            i5_parcel = 2
            parcel_RR_flag = True
        ElseIf (UCase(parcel_list(0)) = "RRPARCEL") Then
            ''''    ''''''''''''''''''''  third case:  rrparcel  n project  .  .  .
            ''''''''''''''''''''''''''''  "rr" and "parcel" written as one word
            i4_parcel = 1
            i5_parcel = 2
            parcel_RR_flag = True
        Else
            i4_parcel = 1
            i5_parcel = 2
            parcel_RR_flag = False
        End If

        parcel_parcelnum = parcel_list(i4_parcel)
        parcel_projno = parcel_list(i5_parcel)

        ' Words between the project number and the last word join into the project number; the
        ' last word is always the station. For example, "PARCEL 12 100 200 3+50" gives parcel 12,
        ' project "100 200" and station "3+50".
        If ((parcel_n - i5_parcel) > 1) Then
            For i1_parcel = i5_parcel + 1 To (parcel_n - 1)
                parcel_projno = parcel_projno + " " + parcel_list(i1_parcel)
            Next
        End If
        parcel_station = parcel_list(parcel_n)

        ' Built before the comma is added to the project number.
        parcel_filename = "P" + parcel_projno
        parcel_projno = parcel_projno + ","
        parcel_station = parcel_station + ","

        If (parcel_RR_flag = True) Then
            parcel_RR()
        End If

        i3_parcel = 1

        ' Three heading lines follow the command, then the first data line. i3_parcel records
        ' which read hit end of file.
        If EOF(comm.mrdr) Then GoTo parcel_eof
        parcel_owner = LineInput(comm.mrdr)

        i3_parcel = 2
        If EOF(comm.mrdr) Then GoTo parcel_eof
        parcel_section = LineInput(comm.mrdr)

        i3_parcel = 3
        If EOF(comm.mrdr) Then GoTo parcel_eof
        parcel_sheet = LineInput(comm.mrdr)

        parcel_owner = fixcap(parcel_owner)
        parcel_section = fixcap(parcel_section)
        parcel_sheet = fixcap(parcel_sheet)

        i3_parcel = 4
        If EOF(comm.mrdr) Then GoTo parcel_eof
        comm.inrec = LineInput(comm.mrdr)
        ' Tabs become spaces so split2 sees them as word breaks.
        comm.inrec = Replace(comm.inrec, Chr(9), " ")

        PrintLine(comm.mout, " " + parcel_owner)
        PrintLine(comm.mout, " " + parcel_section)
        PrintLine(comm.mout, " " + parcel_sheet)
        PrintLine(comm.mout, " " + comm.inrec)
        Exit Sub

parcel_eof:
        PrintLine(comm.mout, "End of file reading parcels, where= " + CStr(i3_parcel))
        comm.ierrsw = 1
        Exit Sub

    End Sub

    Sub parcel_RR() 'grab parcel RR line and get ready to write it out

        '''''''''''''''''''''''''''

        If (EOF(comm.mrdr)) Then

            parcel_error("RR input line")
            Exit Sub
        End If

        Dim rr_line As String = LineInput(comm.mrdr)
        PrintLine(comm.mout, " " + rr_line)

        rr_line = Trim(rr_line)

        Dim rr_line_split() As String = split2(rr_line)
        Dim rr_point_end As Integer = UBound(rr_line_split)

        If (rr_point_end < 0) Then

            parcel_error("RR input line")
            Exit Sub
        End If

        If (Not IsNumeric(rr_line_split(0))) Then

            parcel_error("invalid RR point number")
            Exit Sub

        End If

        parcel_RR_point = CInt(rr_line_split(0))

        ''''''    find the space after the point number, ignoring everything before it
        Dim rr_comma As Integer = InStr(rr_line, " ")

        If (rr_comma < 1) Then
            parcel_error("invalid RR line")
            Exit Sub
        End If

        ' Station, company and map are comma-separated and at least three fields are needed.
        ' Fields after the third are ignored, so the map text cannot hold a comma.
        rr_line_split = Split(Trim(Mid(rr_line, rr_comma + 1)), ",")
        If (UBound(rr_line_split) < 2) Then
            parcel_error("invalid RR line")
            Exit Sub

        End If

        parcel_RR_station = rr_line_split(0)
        parcel_RR_company = rr_line_split(1)
        parcel_RR_map = rr_line_split(2)

        '''''''''''''''''''''''''

        Exit Sub
    End Sub

    ''' <summary>
    ''' j = 1 continues the opening sentence, so the map ends with a comma. j = 2 follows a finished
    ''' sentence and ends with a period. j also picks which parcel point the tie from the railroad point runs to.
    ''' </summary>
    Sub parcel_rr2(ByVal j As Integer, ByVal ndecd As Integer)

        If (j = 1) Then
            parout("and which said Point of Beginning is also located")
        Else
            parout("Said Point of Beginning is also located")
        End If

        Dim dist As Double, azii As Double

        call distaz(parcel_RR_point, comm.ipt(j), dist, azii)
        If (comm.ierrsw <> 0) Then
            Exit Sub
        End If

        parout(format_parcel_bearing(azii))

        parout("a distance of")

        call parnum(dist, ndecd)

        call feetot()

        parout("from a point on the centerline of the")
        parout(parcel_RR_company)
        parout("at railroad station")
        parout(parcel_RR_station)
        parout("and in accordance with Stationing shown on")

        If (j = 1) Then
            parout(parcel_RR_map + ",")
        Else
            parout(parcel_RR_map + ".")
        End If

    End Sub

    Sub parcel_error(ByVal message As String)

        PrintLine(comm.mout, "Error in parcel command: " + message)
        comm.ierrsw = 1
        Exit Sub

    End Sub

    Sub parcel2()

        PrintLine(comm.mout, " ------------------------------------------------------------------------")

        parout("parcel ")
        parout(parcel_parcelnum)
        parout("")
        parout(parcel_owner)
        parout("")
        parout(parcel_section)
        parout("")
        parout("")
        parout("From a point on the centerline of State Project No.")
        parout(parcel_projno)
        parout("at Station")
        parout(parcel_station)

        Exit Sub
    End Sub
    Sub parcel3()
        parout("All of which comprises Parcel")
        parout(parcel_parcelnum)
        parout("as shown on")
        parout(parcel_sheet)
        parout("of the Right of Way Map of State Project No.")
        parout(parcel_projno)

        Exit Sub
    End Sub

    Sub parcel4()

        parout("")
        PrintLine(comm.mout, " ------------------------------------------------------------------------")

        Dim ioutsc As Integer

        vmio("fsclose", fscb, ioutsc, parcel_owner)


        Exit Sub
    End Sub

    Function format_parcel_bearing(ByVal angle As Double) As String
        ''' gets bearing for format_parcel_bearing
        '''''''''''''''''''''''''''''''''''''''''''

        Dim quad As String
        Dim quad2 As String
        Dim newdeg As Integer
        Dim newmin As Integer
        Dim newsec As Double


        aztobr(angle, quad, quad2)
        degre2(newdeg, newmin, newsec, angle)

        Dim i As Integer
        ''temporary integer, the seconds come back as a double

        i = newsec

        If (i >= 60) Then
            i = i - 60
            newmin = newmin + 1
        End If
        If (newmin >= 60) Then
            newmin = newmin - 60
            newdeg = newdeg + 1
        End If

        ''' return the value of the function
        format_parcel_bearing = pbearp(quad, newdeg, newmin, i, quad2)

        Exit Function
    End Function
    Function fixcap(ByVal streng As String) As String

        Dim length As Integer
        Dim [char] As String
        Dim i As Integer

        ''' routine to capitalize first letter of each word in streng

        'First strip off leading space
        streng = Replace(streng, Chr(9), " ")
        streng = Trim(streng)

        length = Len(streng)
        If (length = 0) Then Return (streng)

        [char] = " "
        streng = LCase(streng)
        For i = 1 To length
            ' A letter is capitalized after a space or hyphen, so "SMITH-JONES ET AL" becomes
            ' "Smith-Jones et al".
            If ([char] = " " Or [char] = "-") Then Mid(streng, i, 1) = UCase(Mid(streng, i, 1))
            [char] = Mid(streng, i, 1)
        Next

        streng = Replace(streng, "Et Al", "et al")
        streng = Replace(streng, "Et Ux", "et ux")

        Return (streng)

    End Function

    Sub parnum(ByVal xnum As Double, ByVal ndec As Integer)

        Dim strnum As String
        strnum = FormatNumber(xnum, ndec, TriState.True)   ' format it
        parout(strnum)    ' and send it out


        Exit Sub
    End Sub

    Sub parout(ByVal streng As String)

        Static buffer As String   ' text of the line being built
        Static ll As Integer      ' length of the line being built

        Dim il As Integer
        Dim jrow As Integer
        Dim n As Integer   ' general temp. integer
        Dim ier As Integer

        Dim ls As String
        Dim lsarr() As String

        ''' put text into buffer
        Dim ich As Integer

        '' length of this line
        il = Len(streng)

        ' An empty string flushes the line being built to both the listing and parcel.out. parcel2
        ' uses it to end heading lines.
        If il < 1 Then
            PrintLine(comm.mout, " " + buffer)

            vmio("fswrite", fscb, ier, buffer)   ' write out the buffer

            ll = 0                          ' reset pointers
            buffer = ""

            Exit Sub

        End If


        ' Lines are kept under 72 characters, and every word is followed by one space.
        If ll + il < 72 Then
            buffer = buffer + streng + " "
            ll = ll + il + 1

        Else   ' else we have to "word-wrap"
            'loop on words
            ls = streng
            lsarr = split2(ls)
            n = UBound(lsarr)     ' number of non-blank words
            For jrow = 0 To n
                ich = Len(lsarr(jrow))

                ' A single word of 72 or more characters still goes in, alone, after the flush.
                If ich + ll >= 72 Then
                    PrintLine(comm.mout, " " + buffer)

                    vmio("fswrite", fscb, ier, buffer)   ' write out the buffer
                    ll = 0                          ' reset pointers
                    buffer = ""

                End If
                buffer = buffer + lsarr(jrow) + " "
                ll = ll + ich + 1

            Next jrow

            ''''''''''''''''''''''''''''''
            If Right(streng, 1) = " " Then
                buffer = buffer + " "
                ll = ll + 1
            End If

            ''''''''''''''''''''''''''''''

        End If


    End Sub

    Sub feetot()

        If comm.metric = 1 Then
            Call parout("meters")
        Else
            Call parout("feet")
        End If

        Return

    End Sub

    Function pbearp(ByVal ibear1 As String, ByVal jdeg As Integer, ByVal jmin As Integer, ByVal isec As Integer, ByVal ibear2 As String) As String

        ' Chr(194) followed by Chr(176) form the two UTF-8 bytes of the degree sign. Right("0" +
        ' ..., 2) pads each field to two digits, and quadrant bearings stay within 0 to 90
        ' degrees.
        pbearp = ibear1 & Right("0" + CStr(jdeg), 2) _
            & Chr(194) & Chr(176) & Right("0" + CStr(jmin), 2) + "'" _
            & Right("0" + CStr(isec), 2) + Chr(34) + ibear2

    End Function

    Sub vmio(ByVal action As String, ByVal scb As String, ByVal ircode As Integer, ByVal ioarea As String)

        ''''' open the output file on the first call

        If (comm.ifirstvmio = 0) Then

            Dim fulfilename As String

            ' parcel.out is opened once per run and truncated. Every later parcel is appended
            ' through the same handle.
            fulfilename = comm.datapath + "parcel.out"   ' start fresh
            comm.file9 = FreeFile()

            FileOpen(comm.file9, fulfilename, OpenMode.Output, OpenAccess.Write)

        End If    ' call vmio first time only test
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
        comm.ifirstvmio = 1
        ''''''    actual file i/o'''
        ''''''''''''''''''''''''''''''''''''''''''''

        If UCase(action) = "FSWRITE" Then
            PrintLine(comm.file9, " " + ioarea)
        End If

        ' "fsclose" writes only a blank separator line and leaves the file open for the next
        ' parcel.
        If (UCase(action) = "FSCLOSE") Then
            PrintLine(comm.file9, "")

        End If


    End Sub

End Module
