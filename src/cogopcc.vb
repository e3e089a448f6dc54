' Coordinate-geometry support routines for a command-driven survey program: they classify each
' input record, parse its numbers and bearing letters, turn point-number arguments into distances
' or angles, and keep tables of numbered points and circular curves. Shared state lives in comm
' (current record, parsed data() and lim() arrays, command index idito, error switch ierrsw, unit
' mode), in st for point coordinates and in cv for saved curves. A record goes through check,
' which sets idito, then decode, which fills data() and lim(), then delim, which replaces flagged
' point numbers using distaz, angle1 and aztobr. Geometry routines read points with recall and
' write them with store, and report failure by setting comm.ierrsw, so callers test it after each
' call. Angles are radians, azimuths run clockwise from north (+y), and points -1 to -3 are
' scratch points held in ywk/xwk.
Imports System.Math
Module cogopcc

    ''' <summary>
    ''' Returns the clockwise angle at the middle point, turned from the line toward the first point
    ''' to the line toward the third, in the range 0 up to but not including 2π.
    ''' </summary>
    Public Function angle1(ByVal k2 As Integer, ByVal j2 As Integer, ByVal n2 As Integer) As Double
        ' Enters:  three point numbers
        ' Returns: angle in radians between k2---j2 and j2---n2

        Dim sdis1, sdis2, saz1, saz2, sang As Double
        Dim kpt1, jpt2, npt3 As Integer

        ' idito 62 is the position of ANG in check's tables; under that command the arguments are
        ' ignored, the three points come from data(1) to data(3), and the angle and one leg are
        ' printed.
        If comm.idito = 62 Then
            kpt1 = comm.data(1)
            jpt2 = comm.data(2)
            npt3 = comm.data(3)
        Else
            kpt1 = k2
            jpt2 = j2
            npt3 = n2
        End If
        distaz(jpt2, npt3, sdis1, saz1)
        If comm.ierrsw <> 0 Then Return 0
        ' A leg shorter than 0.00005 leaves the angle undefined: ierrsw is set and 0 returned,
        ' with a message only under ANG.
        If sdis1 < 0.00005 Then
            If (comm.idito = 62) Then PrintLine(comm.mout, "   ** ERROR ** Points " & CStr(jpt2) & " and " & _
                CStr(npt3) & " coincide")
            comm.ierrsw = 1
            Return 0.0
        End If
        distaz(jpt2, kpt1, sdis2, saz2)
        If comm.ierrsw <> 0 Then Return 0
        If sdis2 < 0.00005 Then
            If (comm.idito = 62) Then PrintLine(comm.mout, "   ** ERROR ** Points " & CStr(jpt2) & " and " & _
                CStr(kpt1) & " coincide")
            comm.ierrsw = 1
            Return 0.0
        End If

        ' Example: azimuth toward the third point 90° and toward the first 0° gives 90°; with 0°
        ' and 270° the difference -270° wraps to 90°.
        sang = saz1 - saz2
        If sang < 0 Then sang = sang + 2 * PI
        If (comm.idito = 62) Then
            PrintLine(comm.mout, " Pts." & ifmt(kpt1, 7) & ifmt(jpt2, 7) & ifmt(npt3, 7) & "    Ang=" & az2prt(sang, 1))
            PrintLine(comm.mout, "   From pt. " & ifmt(jpt2, 5) & " to pt. " & ifmt(npt3, 5) & _
                "   Dist=" & xfmt(sdis1, 14, 4))
        End If
        Return sang
    End Function

    ''' <summary>
    ''' Classifies comm.inrec and sets comm.idito to the command's position in the tables below, the
    ''' value the rest of the program switches on.
    ''' </summary>
    Public Sub check()
        ' Checks input record for its command code
        Dim i, k As Integer
        Dim s, test As String
        ' ctable holds short codes and dtable, at the same positions, long names of at most ten
        ' characters; a match in either table gives the same position.
        Static ctable As String() = {"STO", "", "*", "EOJ", "EOR", "STR", "KNO", "CLR", "DMP", "RED", "DIS", "LAZ", "LBR", "LAN", "LDF", "LLN", "IAZ", "IBR", "PLN", "PIN", "AIN", "BIN", "ALP", "ALA", "ALB", "AA", "AR", "ARA", "ARB", "SEG", "SPL", "SMI", "TAN", "SC", "ALN", "DC", "CPA", "COF", "SFC", "OFA", "DLE", "DAE", "DA", "ADS", "AAS", "ABS", "VS", "VE", "ES", "OE", "CD", "SL", "TOF", "S/S", "S/L", "S/O", "COP", "L/S", "C/S", "SS", "CS", "FA", "ANG", "ARC", "EJT", "CR", "AST", "MUA", "TOA", "LOT", "CEN", "MIC", "PAR", "SOU", "NOR", "MET", "E2M", "M2E", "APL", "ASC", "SCL", "PLT", "PLL", "PLC", "PLA", "PLP", "PL2", "PA2", "LAB", "LA2", "PEN", "TXT", "RR", "", "", "", "", "", "", "DEC", "LOTS", "D", "P", "M", "A", "N", "S", "G"}
        Static dtable As String() = {"STO", "", "*", "END/OF/JOB", "END/OF/RUN", "STORE", "KNOWN", "CLEAR", "DUMP", "REDEFINE", "DISTANCE", "LOCATE/AZI", "LOCATE/BEA", "LOCATE/ANG", "LOCATE/DEF", "LOCATE/LIN", "INVERSE/AZ", "INVERSE/BE", "PARALLEL/L", "POINTS/INT", "AZ/INTERSE", "BR/INTERSE", "ARC/LINE/P", "ARC/LINE/A", "ARC/LINE/B", "ARC/ARC/IN", "AREA", "AREA/AZIMU", "AREA/BEARI", "SEGMENT", "SEGMENT/PL", "SEGMENT/MI", "TANGENT", "SIMPLE/CUR", "ALIGNMENT", "DEFINE/CUR", "COORD/POA", "COORD/OFFS", "STATION/FR", "OFFSET/ALI", "DIVIDE/LIN", "DIVIDE/ARC", "DIVIDE/ARE", "ADJUST/DEF", "ADJUST/AZI", "ADJUST/BEA", "VERTICAL/S", "VERTICAL/E", "EVEN/STATI", "OFFSET/ELE", "CURVE/DRAI", "SLOPE/LENG", "TANGENT/OF", "SIMPLE/SPI", "SPIRAL/LEN", "SPIRAL/OFF", "COORD/POSP", "LINE/SPIRA", "COMPOUND/S", "SPIRAL/SPI", "CURVE/SPIR", "FIT/ALIGNM", "ANGLE", "ARC/POINT", "EJECT", "CARRIAGE/R", "AREA/STORE", "MULTIPLY/A", "TOTAL/AREA", "LOTS/COMP", "CENTER", "MICRO", "PARCEL", "SOUTH", "NORTH", "METRIC", "ENGLISH/TO", "METRIC/TO/", "AUTO/PLOT", "ASCALE", "SCALE", "PLOT", "PLOT/LINES", "PLOT/CURVE", "PLOT/ALIGN", "PLOT/POINT", "PLOT/2", "PLOT/AL/2", "LABEL", "LABEL/2", "PEN", "TEXT", "RRPARCEL", "", "", "", "", "", "", "DECIMALS", "LOTS", "D", "P", "M", "A", "N", "S", "G"}

        comm.inrec = Trim(comm.inrec)
        If Len(comm.inrec) = 0 Then
            comm.idito = 2 'Command found is comment
            Return
        End If

        s = Left(comm.inrec, 1)
        If s = "*" Then
            comm.idito = 2 'Command found is comment
            Return
        End If

        ' A record that starts like a number is a data line: idito is left as it is so the data
        ' continues the previous command, except that after a comment it becomes 5.
        Select Case s
            Case "0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "-", "+", "."
                If (comm.idito = 2) Then comm.idito = 5 'Command found is begining of data for CD
                Return
            Case Else
        End Select

        ' Only the first word, cut to ten characters, is compared, so LOCATE/AZIMUTH 1 2 is tested
        ' as LOCATE/AZI and found at position 11.
        test = Left(comm.inrec, 10)
        i = InStr(test, " ")
        If i > 1 Then test = Left(test, i - 1)

        k = 999
        For i = 0 To 107
            If (test = ctable(i)) Or (test = dtable(i)) Then k = i : Exit For
        Next
        ' An unknown code sets ierrsw but the record is then treated as a comment.
        If k = 999 Then
            PrintLine(comm.mout, "   ** ERROR ** Invalid command code - comment assumed")
            comm.ierrsw = 1
            comm.idito = 2
            Return
        End If

        ' RR is processed as PAR
        If (k = 92) Then k = 72
        ' Positions above 100 are the single letters D, P, M, A, N, S and G; they return without
        ' changing idito. STO maps to STR's position 5 and LOTS to LOT's 69, so aliases share one
        ' code, as RR shares PAR's 72.
        If k > 100 Then Return
        If k = 0 Then k = 5
        If (k = 100) Then k = 69
        comm.idito = k
    End Sub ' check()

    ''' <summary>
    ''' Stores at i2 the point reached from i1 by going dis along azimuth azim; east gains dis times
    ''' sin and north dis times cos, since azimuths run clockwise from north. Example: azim π/2 and
    ''' dis 10 adds 10 to x only. If i1 cannot be recalled nothing is stored.
    ''' </summary>
    Public Sub findpt(ByVal i1 As Integer, ByVal i2 As Integer, ByVal dis As Double, ByVal azim As Double)
        ' Find new point coordinates given occupied point, foresight (direction, distance).

        Dim sx, sy, ubx, uby As Double

        recall(i1, sy, sx)
        If comm.ierrsw <> 0 Then Return
        ubx = sx + dis * Sin(azim)
        uby = sy + dis * Cos(azim)
        store(i2, uby, ubx)
    End Sub

    ''' <summary>
    ''' Splits an angle into whole degrees, minutes and seconds after folding it into 0 up to but
    ''' not including 360°, rounding seconds of 59.995 or more up to the next minute and carrying
    ''' through degrees.
    ''' </summary>
    Public Sub degree(ByRef jdeg As Integer, ByRef jmin As Integer, ByRef xsec As Double, ByVal rad As Double)
        ' Converts radians to degrees / minutes / seconds.

        Dim angdg, angmn As Double

        angdg = rad * (180 / PI)
        While angdg < 0
            angdg = angdg + 360
        End While
        While angdg >= 360
            angdg = angdg - 360
        End While

        jdeg = CInt(Fix(angdg))
        angmn = (angdg - jdeg) * 60
        jmin = CInt(Fix(angmn))
        xsec = (angmn - jmin) * 60
        ' Example: 29.99999° first gives 29° 59' 59.99964"; the carry yields 30° 0' 0". 359.99999°
        ' carries to 360 and wraps to 0.
        If xsec < 59.995 Then Return

        xsec = 0.0
        jmin += 1
        If jmin < 60 Then Return

        jmin = 0
        jdeg += 1
        If jdeg < 360 Then Return
        jdeg -= 360

    End Sub

    ''' <summary>
    ''' Same split as degree but without the seconds carry, and the fold leaves exactly 360° as 360,
    ''' so 2π returns 360-0-0. delim uses this form to write azimuths back into data().
    ''' </summary>
    Public Sub degre2(ByRef ideg As Integer, ByRef min As Integer, ByRef sec As Double, ByVal rad As Double)
        ' Split a bearing/azimuth into its degree,minutes,seconds components

        Dim angdeg, angmin As Double

        angdeg = rad * (180 / PI)
        While angdeg < 0
            angdeg = angdeg + 360
        End While
        While angdeg > 360
            angdeg = angdeg - 360
        End While

        ideg = CInt(Fix(angdeg))
        angmin = (angdeg - ideg) * 60
        min = CInt(Fix(angmin))
        sec = (angmin - min) * 60
    End Sub

    ''' <summary>
    ''' Builds radians from the magnitudes of the three parts; only the sign of deg sets the sign of
    ''' the result, so -10 30 0 gives -10.5° in radians. decode stores a typed -0 as -1.0E-40, which
    ''' keeps this sign test working for angles under one degree.
    ''' </summary>
    Public Sub radian(ByVal deg As Double, ByVal xmin As Double, ByVal xsec As Double, ByRef rad As Double)
        Dim adeg, amin, asec As Double

        adeg = Abs(deg)
        amin = Abs(xmin)
        asec = Abs(xsec)
        rad = (adeg + (amin / 60) + (asec / 3600)) * (PI / 180.0)
        If deg < 0 Then rad = -rad
    End Sub

    ''' <summary>
    ''' Returns the plane distance and the azimuth from i1 to i2, clockwise from north in 0 up to
    ''' but not including 2π. If either point cannot be recalled, or ierrsw was already set, dis and
    ''' azim are left as the caller passed them.
    ''' </summary>
    Public Sub distaz(ByVal i1 As Integer, ByVal i2 As Integer, ByRef dis As Double, ByRef azim As Double)
        ' Computes the distance and azimuth between points i1 and i2

        Dim x1, x2, y1, y2, dx, dy As Double

        recall(i1, y1, x1)
        recall(i2, y2, x2)
        If comm.ierrsw <> 0 Then Return

        dx = x2 - x1
        dy = y2 - y1
        dis = Sqrt(dx * dx + dy * dy)

        ' Coincident points get azimuth 0.
        If dis < 0.0000000000000001 Then
            azim = 0.0
        Else
            ' π/2 minus atan2 turns the angle from +x into one from +y: dx 1, dy 0 gives π/2
            ' (east); dx 0, dy -1 gives π (south); dx -1, dy 0 gives -π/2, raised to 3π/2 (west).
            azim = PI / 2.0 - Math.Atan2(dy, dx)
            If azim < 0 Then azim += 2 * PI
        End If

    End Sub

    ''' <summary>
    ''' Prints point number, northing and easting. With numdecimals 16 both get 16 decimals;
    ''' otherwise 4, and magnitudes below 0.00005 are zeroed first so rounding cannot show a
    ''' negative zero.
    ''' </summary>
    Public Sub printp(ByVal i1 As Integer)
        ' Prints coordinates of point i1

        Dim s1, s2 As Double

        If i1 = -71 Then Return
        recall(i1, s2, s1)
        If comm.ierrsw <> 0 Then Return

        Print(comm.mout, ifmt(i1, 7) & "    ")
        If comm.numdecimals = 16 Then
            PrintLine(comm.mout, xfmt(s2, 26, 16) & "     " & xfmt(s1, 26, 16))
            PrintLine(comm.mout, "           ")
            print_it_in_hex(s2)
            PrintLine(comm.mout, "      ")
            print_it_in_hex(s1)
            PrintLine(comm.mout, "")
        Else
            If Abs(s2) < 0.00005 Then s2 = 0
            If Abs(s1) < 0.00005 Then s1 = 0
            PrintLine(comm.mout, xfmt(s2, 16, 4) & "    " & xfmt(s1, 16, 4))
        End If
        ' When micro is 1 a KEY line with easting first, then northing and the raw record, is also
        ' written to file8.
        If (comm.micro) = 1 Then
            PrintLine(comm.file8, " KEY 'XY=," & s1 & ", " & s2 & "' ;" & comm.inrec)
        End If
        If comm.autoplotflag >= 0 Then autop1("plp", i1, 0, 0)
    End Sub

    ''' <summary>
    ''' Prints one point with 4 decimals and a trailing label, without zeroing tiny values; recall
    ''' fills s1 with northing and s2 with easting here.
    ''' </summary>
    Public Sub print2(ByVal i1 As Integer, ByVal lable As String)
        ' Prints coordinates of point i1

        Dim s1, s2 As Double

        recall(i1, s1, s2)
        If comm.ierrsw <> 0 Then Return
        PrintLine(comm.mout, ifmt(i1, 7) & "    " & xfmt(s1, 16, 4) & "    " & xfmt(s2, 16, 4) & "    " & lable)
        If comm.autoplotflag >= 0 Then autop1("plp", i1, 0, 0)
    End Sub

    ''' <summary>
    ''' Converts a bearing angle plus quadrant code (1 NE, 2 SE, 3 SW, 4 NW, the codes decode builds
    ''' from N/S/E/W) to an azimuth in place, after folding the angle into 0 to 2π.
    ''' </summary>
    Public Sub brtoaz(ByVal jquad As Integer, ByRef ang As Double)
        ' Takes bearing angle and quadrant 1,2,3,4 and converts to
        ' azimuth (angle is in radians).

        While ang < 0
            ang += 2 * PI
        End While
        While ang > 2 * PI
            ang -= 2 * PI
        End While

        ' Example: S30E is quadrant 2, so 30° becomes 180 - 30 = 150°; N30W is quadrant 4 and
        ' gives 330°. A bad quadrant leaves the folded angle unconverted and sets ierrsw.
        Select Case jquad
            Case 1
            Case 2 : ang = PI - ang
            Case 3 : ang = PI + ang
            Case 4 : ang = 2 * PI - ang
            Case Else
                PrintLine(comm.mout, "   ** ERROR ** Invalid quadrant - " & CStr(jquad))
                comm.ierrsw = 1
        End Select

    End Sub

    ''' <summary>
    ''' Inverse of brtoaz: replaces ang with the acute bearing angle and returns the N/S letter in
    ''' ibear1 and the E/W letter in ibear2.
    ''' </summary>
    Public Sub aztobr(ByRef ang As Double, ByRef ibear1 As String, ByRef ibear2 As String)
        ' Takes azimuth angle and converts to bearing back "ibear1","ibear2" (angle is in radians)

        ang = dmod(ang, 2 * PI)

        ' Values within 1E-14 of 0, π and π/2 are snapped exactly so round-off cannot tip due
        ' north, south or east into the neighbouring quadrant.
        If ang < 0.00000000000001 Then ang = 0
        If Abs(ang - PI) < 0.00000000000001 Then ang = PI
        If Abs(ang - PI / 2) < 0.00000000000001 Then ang = PI / 2

        ' Example: azimuth 200° gives 20° S W; 300° gives 120° after subtracting π, which is over
        ' 90°, so it becomes 60° N W.
        If ang <= PI / 2 Then
            ibear1 = "N"
            ibear2 = "E"
        ElseIf ang <= PI Then
            ang = PI - ang
            ibear1 = "S"
            ibear2 = "E"
        Else
            ang = ang - PI
            ibear2 = "W"
            If ang <= PI / 2 Then
                ibear1 = "S"
            Else
                ang = PI - ang
                ibear1 = "N"
            End If
        End If

    End Sub

    Public Sub decode()
        ' Converts the argument string SNUMBR1 into real numbers in the array data().
        ' Directional bearings in degree format (S12d34m56.7s)w are converted to azimuths.

        Dim s, snumr1 As String
        Dim isign, lim1, id1, lenstr As Integer
        Dim lstart, idirec, ngdata, errnum As Integer
        Dim iequal As Integer

        snumr1 = ""
        ' A flag left after the last number of the previous record (lim at ndata+1 still set) is
        ' carried into lim(1), so a flag ending one line applies to the first number of the next.
        If comm.ndata >= 0 And comm.ndata < MDAT And comm.lim(comm.ndata + 1) <> 0 Then
            lim1 = comm.lim(comm.ndata + 1)
            comm.delimiterflag = 1
        Else
            lim1 = 0
            comm.delimiterflag = 0
        End If

        idirec = 0                      ' Set once an "N" or "S" bearing character is input
        comm.ndata = 0

        ' set all limit values to zero
        For id1 = 1 To MDAT
            comm.data(id1) = 0 : comm.lim(id1) = 0
        Next
        ' unless it is a point number listing or distance command
        comm.lim(1) = lim1

        ' An empty record leaves data() cleared. Records beginning with P or M and a blank are
        ' scanned from column 1, so that letter is itself read as flag 4 or 5 on the first number.
        lenstr = Len(comm.inrec)
        If (lenstr = 0) Then Return
        ' Check for first character being P or M (point or mistake)
        If Left(comm.inrec, 2) = "P " Then
            ' Command is point number listing: do not process as data
            lstart = 1

        ElseIf Left(comm.inrec, 2) = "M " Then
            ' Command is mistake: do not process as data
            lstart = 1

        Else
            s = Left(comm.inrec, 1)
            Select Case s
                ' Records starting with a digit or sign are all data; any other record skips its
                ' command word by starting at its first blank.
                Case "0" To "9", "-", "+", "."
                    lstart = 1
                Case Else
                    lstart = InStr(comm.inrec, " ")
                    If (lstart = 0) Then Return  ' No numbers in this record
            End Select
        End If

        ' Start a numeric loop
        Dim dirflag As Integer = 0
        ngdata = 0                      ' Number of numeric digits
        snumr1 = ""
        isign = 0
        errnum = 0

        ' Characters gather in snumr1 and donum is called whenever a number ends; the scan stops
        ' at a slash, at the end of the record or at the first error.
        While (lstart <= lenstr) And (errnum = 0)
            s = Mid(comm.inrec, lstart, 1)

            Select Case s
                Case "/"
                    ' A slash ends the record; text after it is ignored.
                    lstart = lenstr + 1
                    If ngdata <> 0 Then donum(snumr1, ngdata, isign, errnum)
                    dirflag = 0
                Case " ", ","
                    If ngdata > 0 Then donum(snumr1, ngdata, isign, errnum)
                    dirflag = 0
                Case "0" To "9"
                    snumr1 = snumr1 & s
                    ngdata += 1
                Case "."
                    ' dirflag marks a decimal point already seen in the current number, so a
                    ' second one is error 803.
                    If (dirflag <> 0) Then
                        errnum = 803
                    End If
                    dirflag = 1
                    snumr1 = snumr1 & s
                    ngdata += 1
                Case "+"
                    isign = 1
                Case "-"
                    ' A minus after digits is error 803; otherwise it starts a negative number and
                    ' is counted in ngdata.
                    If ngdata <> 0 Then errnum = 803
                    isign = -1
                    snumr1 = s
                    ngdata += 1
                Case Else
                    ' ngdata > Abs(isign) is false when only a sign has been read, so a lone minus
                    ' is not stored as a number and its isign stays to negate the flag letter that
                    ' follows.
                    If ngdata > Abs(isign) Then donum(snumr1, ngdata, isign, errnum)
                    dirflag = 0
                    If s <> "N" AndAlso s <> "S" Then
                        If s = "E" OrElse s = "W" Then GoTo do23
                        GoTo do22
                    Else ' We have a bearing
                        ' N stores 1.0 and S 2.0 as a number of their own; a second N or S before
                        ' the matching E or W is error 805.
                        If (idirec) <> 0 Then errnum = 805
                        idirec = 1
                        If comm.ndata >= MDAT Then
                            errnum = 802
                        Else
                            comm.ndata += 1
                        End If
                        If s = "N" Then
                            comm.data(comm.ndata) = 1.0
                        Else
                            comm.data(comm.ndata) = 2.0
                        End If
                        GoTo do30
                    End If
do23:
                    ' E or W must follow the N/S code and three numbers (degrees, minutes,
                    ' seconds), so the code sits at ndata-3; W turns 1 into 4 and 2 into 3.
                    ' Example: N 12 34 56.7 W leaves data 4, 12, 34, 56.7.
                    If comm.ndata < 4 Then
                        errnum = 805
                    Else
                        Dim cx As Double = comm.data(comm.ndata - 3)
                        If (cx <> 1.0) And (cx <> 2.0) Then
                            errnum = 805
                        Else
                            If s = "W" Then
                                comm.data(comm.ndata - 3) = 5 - cx
                            End If
                        End If
                        idirec = 0
                    End If
                    GoTo do30
do22:
                    ' Flag letters map D=1, A=2, G=3, P=4, M=5, B=6; a leading minus stores the
                    ' negative code, which delim applies as a sign on the computed value. Any
                    ' other letter is error 803.
                    iequal = 0
                    If s = "D" Then iequal = 1
                    If s = "A" Then iequal = 2
                    If s = "B" Then iequal = 6
                    If s = "G" Then iequal = 3
                    If s = "P" Then iequal = 4
                    If s = "M" Then iequal = 5
                    If iequal = 0 Then errnum = 803
                    If isign = -1 Then iequal = -iequal

                    comm.delimiterflag = 1
                    If comm.ndata >= MDAT Then
                        errnum = 802
                    Else
                        ' The flag is stored against the slot of the next number to be read, so
                        ' lim(i) describes data(i) for delim.
                        comm.lim(comm.ndata + 1) = iequal
                    End If

do30:
                    ngdata = 0
                    snumr1 = ""
                    isign = 0

            End Select
            If comm.idito = 5 And comm.ndata = 3 Then Exit While ' Used only for CD command
            lstart += 1
        End While

        If ngdata > 0 Then donum(snumr1, ngdata, isign, errnum)

        ' Error number is returned from subroutine donum

        Select Case errnum
            Case 802
                PrintLine(comm.mout, " ** ERROR ** Too many numbers on one line")
                PrintLine(comm.mout, "             Try splitting into two lines")
            Case 803
                ' The $ line is indented by the scan position to mark where the error was found.
                If (lstart = 1) Then s = " $" Else s = Space(lstart) & "$"
                PrintLine(comm.mout, s)
                PrintLine(comm.mout, " ** ERROR ** Invalid number or character")
            Case 805
                PrintLine(comm.mout, " ** ERROR ** Invalid bearing")
            Case Else
        End Select

        ' Any error leaves data() partly filled and sets ierrsw for the caller to test.
        If (errnum <> 0) Then
            comm.ierrsw = 1
        End If
    End Sub ' decode()

    ''' <summary>
    ''' Appends Val(number) to data() and resets the caller's buffer, digit count and sign through
    ''' the ByRef arguments. One number too many gives error 802 and resets ndata to 0 instead of
    ''' indexing past MDAT.
    ''' </summary>
    Public Sub donum(ByRef number As String, ByRef ndigits As Integer, ByRef isign As Integer, ByRef errnum As Integer)
        ' Takes the string argument number and converts it into a real number
        ' (not more than ten digits allowed).
        ' isign:  0=number is positive
        '        -1=number is negative
        '         1=number has a plus sign (this is ignored)

        If ndigits = 0 Then Return
        comm.ndata += 1
        If comm.ndata > MDAT Then
            errnum = 802
            comm.ierrsw = 1
            comm.ndata = 0 ' Safest value
        Else
            comm.data(comm.ndata) = Val(number)
            ' A negative zero such as -0 is kept as -1.0E-40 so a later sign test, like the one in
            ' radian, still sees it as negative.
            If isign = -1 And comm.data(comm.ndata) = 0 Then comm.data(comm.ndata) = -1.0E-40
            number = ""
            ndigits = 0
            isign = 0
        End If
    End Sub ' donum()

    ''' <summary>
    ''' Walks data() with its lim() flags and rewrites flagged point numbers in place, shifting
    ''' later values and flags so arguments keep their order; i is advanced past the values it
    ''' writes.
    ''' </summary>
    Public Sub delim()
        ' Processes input data arguments, data().  Computes distances and bearings from user input data.
        ' Computes point coordinates using distance/direction, offset distances, azimuth to point and
        ' distance from point, interpolates along curves, lays off a given chainage distance and enters
        ' the coordinates into array COM.  Converts bearing argument into decimal degrees into the
        ' array element following the distance flag, etc.
        ' Sign preceding bearing determines the way radians are computed.

        Dim i, i1, i2, j, i5, idegre, i3, imin As Integer
        Dim s1, sdisto, azim1, sec1 As Double

        Dim ibear1 As String = " "
        Dim ibear2 As String = " "

        i = 0

        While i < comm.ndata
            i += 1
            ' Note that the sign of lim(i) = 1 or 2 determines how the azimuth
            ' or azimuth-to-point is computed.

            i5 = System.Math.Abs(comm.lim(i))
            ' Only the flag's size picks the case; its sign is applied to the computed result.
            Select Case i5
                Case 1
                    ' Convert point coordinate information into a distance

                    i1 = comm.data(i) ' point number from
                    i2 = comm.data(i + 1) ' point number to
                    distaz(i1, i2, sdisto, azim1)
                    If comm.ierrsw <> 0 Then Return
                    ' Sign on input distance determines sign on computed distance
                    If comm.lim(i) = -1 Then sdisto = -sdisto
                    ' Two point numbers shrink to one distance: later values move down one slot
                    ' with their flags. Dividing by convert(1.0) applies convert's factor in
                    ' reverse, so convert of the stored value gives back the coordinate distance;
                    ' with e2m 1, a distance of 100 is stored as 328.0833.
                    comm.ndata -= 1
                    For j = i To comm.ndata
                        comm.data(j) = comm.data(j + 1)
                        comm.lim(j) = comm.lim(j + 1)
                    Next j
                    ' removes the 'point from' and 'point to' data()-values for distance
                    comm.data(i) = sdisto / convert(1.0)
                    ' replaces with computed distance
                Case 2, 3
                    ' Convert point coordinate information into direction information
                    ' 2 = azimuth, 3 = azimuth-to-point
                    If i5 = 2 Then
                        i1 = comm.data(i) : i2 = comm.data(i + 1) ' point 1,2
                        distaz(i1, i2, sdisto, azim1)
                        ' computes the azimuth between point 1 and point 2
                    Else
                        i3 = comm.data(i) : i1 = comm.data(i + 1) : i2 = comm.data(i + 2) ' point 1,2,3
                        ' angle1 gets the three points in order, so the result is the clockwise
                        ' angle at data(i+1); under ANG (idito 62) angle1 reads data(1) to data(3)
                        ' instead.
                        azim1 = angle1(i3, i1, i2)
                        ' computes the angle at point 2 from point 1 to point 3
                    End If
                    If comm.ierrsw <> 0 Then Return
                    ' Two inputs become three outputs, so everything from i+1 moves up one slot,
                    ' flags included. Three points already fill the three slots.
                    If i5 = 2 Then
                        comm.ndata += 1
                        For j = comm.ndata To i + 1 Step -1
                            comm.data(j) = comm.data(j - 1)
                            comm.lim(j) = comm.lim(j - 1)
                        Next j
                    End If
                    ' shifts data() and lim() up by one from position i+1
                    If comm.lim(i) < 0 Then azim1 = -azim1
                    ' A negative flag negates the azimuth and degre2 folds it back, so -A on an
                    ' azimuth of 30° yields 330-0-0.
                    degre2(idegre, imin, sec1, azim1)
                    ' converts decimal azimuth to idegre-imin-sec1 format

                    comm.data(i) = idegre
                    comm.data(i + 1) = imin
                    comm.data(i + 2) = sec1
                    ' Skips the three slots just written; the loop's own increment then reaches
                    ' the next argument.
                    i = i + 2

                ' B: two points become four values, the quadrant code (1 NE, 2 SE, 3 SW, 4 NW) and
                ' the bearing's degrees, minutes and seconds. Example: azimuth 200° gives 3, 20,
                ' 0, 0.
                Case 6
                    i1 = comm.data(i) : i2 = comm.data(i + 1)
                    distaz(i1, i2, sdisto, azim1)
                    If comm.ierrsw <> 0 Then Return
                    aztobr(azim1, ibear1, ibear2)
                    s1 = 0
                    If ibear1 = "N" And ibear2 = "E" Then s1 = 1
                    If ibear1 = "S" And ibear2 = "E" Then s1 = 2
                    If ibear1 = "S" And ibear2 = "W" Then s1 = 3
                    If ibear1 = "N" And ibear2 = "W" Then s1 = 4
                    degre2(idegre, imin, sec1, azim1)

                    ' Two slots are added, so every value after the two points moves up by two.
                    comm.ndata += 2
                    For j = comm.ndata To i + 3 Step -1
                        comm.data(j) = comm.data(j - 2)
                        comm.lim(j) = comm.lim(j - 2)
                    Next

                    comm.data(i) = s1
                    comm.data(i + 1) = idegre
                    comm.data(i + 2) = imin
                    comm.data(i + 3) = sec1
                    i = i + 3

                Case Else
                    'Do nothing. Curve-number, radius, beginning and end points are processed
                    '                in subroutine dcurv()
            End Select

        End While
    End Sub ' delim()

    ''' <summary>
    ''' Writes each line through its two points as y = s times x plus b and stores the crossing at
    ''' i5. A line whose x values differ by under 1E-8 is treated as vertical, x equal to its first
    ''' point's x.
    ''' </summary>
    Public Sub isect(ByVal i1 As Integer, ByVal i2 As Integer, ByVal i3 As Integer, ByVal i4 As Integer, ByVal i5 As Integer)
        ' Performs intersection using four points on two known lines store coordinates at point number i5

        Dim y1, y2, y3, y4, x1, x2, x3, x4, y5, x5 As Double
        Dim s1, s2, s3, s4 As Double

        recall(i1, y1, x1)
        recall(i2, y2, x2)
        recall(i3, y3, x3)
        recall(i4, y4, x4)

        If comm.ierrsw <> 0 Then Return

        ' Find intersection of two lines
        If Abs(x2 - x1) < 0.00000001 Then
            ' Two vertical lines, or slopes within 1E-8, set ierrsw to 2 rather than 1 and store
            ' nothing.
            If Abs(x4 - x3) < 0.00000001 Then
                comm.ierrsw = 2
                Return
            End If

            s3 = (y4 - y3) / (x4 - x3)
            s4 = y3 - s3 * x3
            x5 = x1
            y5 = (s3 * x5) + s4

        Else

            s1 = (y2 - y1) / (x2 - x1)
            s2 = y1 - s1 * x1
            If Abs(x4 - x3) < 0.00000001 Then
                x5 = x3
                y5 = s1 * x5 + s2
            Else
                s3 = (y4 - y3) / (x4 - x3)
                s4 = y3 - s3 * x3
                If Abs(s1 - s3) < 0.00000001 Then
                    comm.ierrsw = 2
                    Return
                End If
                ' Example: (0,0)-(1,1) gives s1 1, s2 0; (0,2)-(2,0) gives s3 -1, s4 2; x5 = 2 / 2
                ' = 1 and y5 = 1.
                x5 = (s4 - s2) / (s1 - s3)
                y5 = s1 * x5 + s2
            End If
        End If

        store(i5, y5, x5)

    End Sub

    ''' <summary>
    ''' Numbers 1 to 999999 go to the permanent store and -1 to -3 to ywk/xwk indexed by the
    ''' magnitude; 0 and anything else is rejected with ierrsw set.
    ''' </summary>
    Public Sub store(ByVal ipoint As Integer, ByVal yvalue As Double, ByVal xvalue As Double)
        ' Stores coordinates in arrays

        Dim iwh As Integer

        If ipoint < -3 Or ipoint > 999999 Or ipoint = 0 Then
            PrintLine(comm.mout, "   ** ERROR **   Invalid point number: " & CStr(ipoint))
            comm.ierrsw = 1
        Else

            If ipoint < 0 Then
                comm.ywk(-ipoint) = yvalue
                comm.xwk(-ipoint) = xvalue
            Else
                ' Numbers up to MAXPTS index iptr directly, larger ones are looked up in the
                ' ipthi/iptrhi list; either gives a slot in ystore/xstore, 0 meaning not yet
                ' stored.
                If ipoint <= MAXPTS Then
                    iwh = st.iptr(ipoint)
                Else
                    iwh = igethi(ipoint)
                End If

                If iwh <> 0 Then
                    ' Overwriting with a value that moves by 0.00005 or more prints a warning and
                    ' counts it in nwarn, except under the commands at table positions 42 and 53
                    ' to 61; the new value is stored either way.
                    If Not comm.idito = 42 And (comm.idito < 53 Or comm.idito > 61) Then
                        If Abs(yvalue - st.ystore(iwh)) >= 0.00005 Or Abs(xvalue - st.xstore(iwh)) >= 0.00005 Then
                            PrintLine(comm.mout, "   ** Warning ** point " & ifmt(ipoint, 5) & " previously stored at " & _
                                xfmt(st.ystore(iwh), 14, 4) & xfmt(st.xstore(iwh), 14, 4))
                            comm.nwarn += 1
                        End If
                    End If
                End If

                ' A new point takes the next slot in order; slots are only reset by cleer.
                If iwh = 0 Then
                    st.nextst += 1
                    If st.nextst > MAXPTS Then
                        PrintLine(comm.mout, " ** ERROR *** Too many points (more than 10000)")
                        Return
                    End If
                    If ipoint <= MAXPTS Then
                        st.iptr(ipoint) = st.nextst
                    Else
                        puthi(ipoint, st.nextst)
                    End If
                    iwh = st.nextst
                End If

                st.ystore(iwh) = yvalue
                st.xstore(iwh) = xvalue

            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses store's numbering rules and lookup; a rejected number returns before the outputs are
    ''' touched.
    ''' </summary>
    Public Sub recall(ByVal ipoint As Integer, ByRef yvalue As Double, ByRef xvalue As Double)
        ' Recalls coordinates from arrays

        Dim iwh As Integer
        If ipoint < -3 Or ipoint > 999999 Or ipoint = 0 Then
            PrintLine(comm.mout, "   ** ERROR **   Invalid point number: " & CStr(ipoint))
            comm.ierrsw = 1
            Return
        End If

        If ipoint < 0 Then
            yvalue = comm.ywk(-ipoint)
            xvalue = comm.xwk(-ipoint)
        Else

            If ipoint <= MAXPTS Then
                iwh = st.iptr(ipoint)
            Else
                iwh = igethi(ipoint)
            End If

            If iwh = 0 Then
                ' While idito is 8, an undefined point returns UNINIT in both coordinates
                ' with no error; dump uses this to skip gaps. Otherwise the outputs are left
                ' unchanged and ierrsw is set.
                If comm.idito = 8 Then
                    yvalue = UNINIT
                    xvalue = UNINIT
                Else
                    PrintLine(comm.mout, "   ** ERROR **   Undefined point: " & CStr(ipoint))
                    comm.ierrsw = 1
                End If
            Else
                yvalue = st.ystore(iwh)
                xvalue = st.xstore(iwh)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Linear search of the numhi entries for a number above MAXPTS, returning its storage slot, or
    ''' 0 when absent, which store and recall read as undefined. Order does not matter, so sorthipts
    ''' may reorder the list.
    ''' </summary>
    Public Function igethi(ByVal ipoint As Integer) As Integer
        For i As Integer = 1 To st.numhi
            If st.ipthi(i) = ipoint Then Return st.iptrhi(i)
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Appends a number-to-slot pair; when the list is full it prints an error and records nothing.
    ''' </summary>
    Public Sub puthi(ByVal ipoint As Integer, ByVal nstor As Integer)
        If st.numhi >= MAXPTS Then
            PrintLine(comm.mout, " ** ERROR *** Too many points with number > 10000")
            Return
        End If
        st.numhi += 1
        st.ipthi(st.numhi) = ipoint
        st.iptrhi(st.numhi) = nstor
    End Sub

    ''' <summary>
    ''' Resetting nextst, numhi and iptr is enough to forget every point, since lookups then return
    ''' 0; old coordinates are left to be overwritten.
    ''' </summary>
    Public Sub cleer()
        'Clears arrays for stored points; subroutine called by command cleer(clear)
        ' Call: corec(3,jcurv)  clears curve records

        st.nextst = 0
        st.numhi = 0
        For i As Integer = 1 To MAXPTS
            st.iptr(i) = 0
        Next i
        ' corec with icall 3 clears all 50 curves; the curve number given only has to pass its
        ' range check.
        corec(3, 3)
        cleer2()
    End Sub

    ''' <summary>
    ''' Saves the curve now held in comc as curve jcurv.
    ''' </summary>
    Public Sub storec(ByVal jcurv As Integer)
        corec(1, jcurv)
    End Sub

    ''' <summary>
    ''' Loads curve jcurv into comc.
    ''' </summary>
    Public Sub recalc(ByVal jcurv As Integer)
        corec(2, jcurv)
    End Sub

    ''' <summary>
    ''' icall 1 copies comc into slot jcurv of cv, 2 copies it back and 3 marks every slot empty; a
    ''' curve number outside 1 to 50 sets ierrsw and does nothing.
    ''' </summary>
    Public Sub corec(ByVal icall As Integer, ByVal jcurv As Integer)
        'Store information defining circular curves
        If jcurv < 1 Or jcurv > 50 Then
            PrintLine(comm.mout, "   ** ERROR **   Invalid curve number: " & CStr(jcurv))
            comm.ierrsw = 1
        Else

            Select Case icall
                Case 1
                    ' store
                    cv.sgn2(jcurv) = comc.xsign
                    cv.r2(jcurv) = comc.r
                    cv.aa2(jcurv) = comc.aa
                    cv.ba2(jcurv) = comc.ba
                    cv.sb2(jcurv) = comc.sb
                    cv.stapc2(jcurv) = comc.stapc
                    cv.spt2(jcurv) = comc.spt
                    cv.apc2(jcurv) = comc.apc
                    cv.apt2(jcurv) = comc.apt
                    cv.nb2(jcurv) = comc.nb
                    cv.npc2(jcurv) = comc.npc
                    cv.npt2(jcurv) = comc.npt
                    cv.nc2(jcurv) = comc.nc
                    cv.npi2(jcurv) = comc.npi
                    ' Storing a curve also writes PA2 with its number to file4 when autoplot is
                    ' on.
                    If comm.autoplotflag >= 0 Then PrintLine(comm.file4, "PA2 " & ifmt(jcurv, 5))

                Case 2
                    ' recall
                    comc.xsign = cv.sgn2(jcurv)
                    comc.r = cv.r2(jcurv)
                    comc.aa = cv.aa2(jcurv)
                    comc.ba = cv.ba2(jcurv)
                    comc.sb = cv.sb2(jcurv)
                    comc.stapc = cv.stapc2(jcurv)
                    comc.spt = cv.spt2(jcurv)
                    comc.apc = cv.apc2(jcurv)
                    comc.apt = cv.apt2(jcurv)
                    comc.nb = cv.nb2(jcurv)
                    comc.npc = cv.npc2(jcurv)
                    comc.npt = cv.npt2(jcurv)
                    comc.nc = cv.nc2(jcurv)
                    comc.npi = cv.npi2(jcurv)
                    ' Recalling an empty slot is an error except under DMP (idito 8), whose
                    ' listing skips empty curves.
                    If (comc.npc = NOINIT) And (comm.idito <> 8) Then
                        PrintLine(comm.mout, "   ** ERROR **   Undefined curve: " & CStr(jcurv))
                        comm.ierrsw = 1
                    End If

                Case 3
                    'Clear arrays that store curve data
                    For i As Integer = 1 To 50
                        ' npc2 = NOINIT marks an empty curve. Recalling one reports an error except
                        ' while idito is 8.
                        cv.npc2(i) = NOINIT
                    Next i
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Folds x into 0 up to but not including y by repeated subtraction or addition, so y must be
    ''' positive and the loop count grows with x/y. Example: dmod(-1, 2π) gives 2π - 1.
    ''' </summary>
    Public Function dmod(ByVal x As Double, ByVal y As Double) As Double
        ' Remainder modulo y, always positive

        While x >= y
            x -= y
        End While
        While x < 0
            x += y
        End While
        Return x
    End Function

    ''' <summary>
    ''' Uses 3937/1200 feet per metre, squared; 1 square metre gives about 10.7639 square feet.
    ''' </summary>
    Public Function sm2sf(ByVal sm As Double) As Double
        ' Convert sm to sf (square meters to square feet)
        Return sm * 3937 * 3937 / (1200 * 1200)
    End Function

    ''' <summary>
    ''' Example: 100 ft gives 30.48006 m.
    ''' </summary>
    Public Function ft2m(ByVal ft As Double) As Double
        ' Convert ft to m
        Return ft * 1200 / 3937
    End Function

    ''' <summary>
    ''' Lists a range of points and then a range of curves, optionally also writing them to a .dmp
    ''' file as STR and DC records, codes that check recognises.
    ''' </summary>
    Public Sub dump()
        ' Dumps stored points and curves
        ' STR,i,j    DMP,i,j   COP,m,n
        Dim s5, s4 As Double

        Dim i1, ibotp, imid2, i3, i4, i2, i5, i6, n2 As Integer

        ' With four numbers they are first point, last point, first curve, last curve, and no file
        ' is written; with five, the third is the file flag (0 or 1) and the curves follow it.
        i3 = comm.data(1) '  point number or n1
        i4 = comm.data(2) '  n2
        i2 = comm.data(3) '  fileflag

        ' A single point number lists just that point; both zero skip the points and go straight
        ' to curves.
        If i4 = 0 Then i4 = i3
        If Not (i4 = 0 And i3 = 0) Then
            If i4 > 999999 Or i3 > 999999 Or i3 < 1 Or i4 < i3 Then GoTo badcmd
            If (comm.ndata = 4) Then i2 = 0
            If (i2 <> 0) AndAlso (i2 <> 1) Then GoTo badcmd

            ' The dump file is opened once per run, tracked by idump, and named after savefilename
            ' with its extension replaced by .dmp.
            If i2 = 1 AndAlso comm.idump = 0 Then
                Dim s As String = comm.savefilename
                Dim iperiod As Integer = InStrRev(s, ".")
                If (iperiod) Then s = Left(s, iperiod - 1)
                s = s + ".dmp"
                comm.file7 = FreeFile()
                FileOpen(comm.file7, s, OpenMode.Output, OpenAccess.Write)
                PrintLine(comm.file7, "* DUMP of " & comm.savefilename & "   Date: " & DateString & "   Time: " & TimeString)
                If (comm.metric = 1) Then PrintLine(comm.file7, "METRIC")
                comm.idump = 1
            End If
            ' Numbers up to MAXPTS are walked one by one; under DMP recall returns UNINIT for
            ' gaps, which are skipped.
            If (i4 <= MAXPTS) Then imid2 = i4 Else imid2 = MAXPTS
            For i1 = i3 To imid2
                recall(i1, s4, s5)
                If (s4 = UNINIT) Then Continue For
                If (Abs(s4) < 0.0000000000005) Then s4 = 0
                If (Abs(s5) < 0.0000000000005) Then s5 = 0
                PrintLine(comm.mout, ifmt(i1, 7) & xfmt(s4, 23, 12) & xfmt(s5, 23, 12))
                If (i2 = 1) Then
                    PrintLine(comm.file7, "STR " & ifmt(i1, 6) & xfmt(s4, 24, 12) & xfmt(s5, 24, 12))
                End If
            Next i1
            ' Numbers above MAXPTS exist only in the high list, so it is sorted and filtered to
            ' the range instead of walking every number.
            If (i4 > MAXPTS) AndAlso (st.numhi > 0) Then
                ' Print points numbered above 10000 in sorted order
                sorthipts()
                For ibotp = 1 To st.numhi
                    i1 = st.ipthi(ibotp)
                    If (i1 >= i3) AndAlso (i1 <= i4) Then
                        recall(i1, s4, s5)
                        PrintLine(comm.mout, ifmt(i1, 7) & xfmt(s4, 23, 12) & xfmt(s5, 23, 12))
                        If (i2 = 1) Then
                            PrintLine(comm.file7, "STR" & ifmt(i1, 7) & xfmt(s4, 24, 12) & xfmt(s5, 24, 12))
                        End If
                    End If
                Next
            End If
            ' Clears ierrsw so errors raised by recall during the listing do not outlive it.
            comm.ierrsw = 0
        End If

        ' Print out curve
        i5 = comm.data(4)
        n2 = comm.data(5)
        If (comm.ndata = 4) Then i5 = comm.data(3)
        If (comm.ndata = 4) Then n2 = comm.data(4)
        If (i5 = 0) Then Return
        If (i5 < 0) Or (i5 > 50) Or (n2 < i5) Or (n2 > 50) Then GoTo badcmd
        ' Curves whose slot is empty are skipped; the others print their fields and, with the file
        ' flag, a DC line.
        For i6 = i5 To n2
            comc.ncurv = i6
            recalc(comc.ncurv)
            If (comc.npc = NOINIT) Then Continue For
            PrintLine(comm.mout, "                         NCURV = " & ifmt(comc.ncurv, 5))
            PrintLine(comm.mout, "                         NPC   = " & ifmt(comc.npc, 5))
            PrintLine(comm.mout, "                         NPT   = " & ifmt(comc.npt, 5))
            PrintLine(comm.mout, "                         NC    = " & ifmt(comc.nc, 5))
            PrintLine(comm.mout, "                         NPI   = " & ifmt(comc.npi, 5))
            PrintLine(comm.mout, "                         SGN   = " & xfmt(comc.xsign, 15, 4))
            PrintLine(comm.mout, "                         R     = " & xfmt(comc.r, 15, 4))
            PrintLine(comm.mout, "                         SPC   = " & xfmt(comc.stapc, 15, 4))
            PrintLine(comm.mout, "                         SPT   = " & xfmt(comc.spt, 15, 4))
            PrintLine(comm.mout, "                         Ahead Azimuth= " & az2prt(comc.aa, 0))
            PrintLine(comm.mout, "                         Back  Azimuth= " & az2prt(comc.ba, 0))
            PrintLine(comm.mout, "                         Azimuth C-PC = " & az2prt(comc.apc, 0))
            PrintLine(comm.mout, "                         Azimuth C-PT = " & az2prt(comc.apt, 0))
            If (i2 = 1) Then
                PrintLine(comm.file7, "DC" & ifmt(comc.ncurv, 6) & ifmt(comc.npc, 6) & xfmt(comc.stapc, 13, 4) & " -1.0 " & ifmt(comc.npt, 5) & xfmt(comc.spt, 13, 4) & ifmt(comc.nc, 6) & xfmt(comc.xsign, 13, 4))
            End If
        Next i6
        Exit Sub

' Any out-of-range argument prints one message and sets ierrsw.
badcmd:
        PrintLine(comm.mout, "   ** ERROR ** Invalid command")
        comm.ierrsw = 1
    End Sub

    ''' <summary>
    ''' Comb sort of the high list by point number, swapping ipthi and iptrhi together so each
    ''' number keeps its slot. The gap shrinks by 10/13 a pass (10 entries: 7, 5, 3, 2, 1), and
    ''' sorting ends after a gap-1 pass with no swaps.
    ''' </summary>
    Public Sub sorthipts()
        If (st.numhi < 2) Then Exit Sub
        ' Comb sort
        Dim i, j As Integer
        Dim gap As Integer = st.numhi
        Dim idummy1, idummy2 As Integer
        Do
            gap = (gap * 10) \ 13
            If (gap < 1) Then gap = 1
            Dim iswitch As Integer = 0
            For i = 1 To st.numhi - gap
                j = i + gap
                If (st.ipthi(i) > st.ipthi(j)) Then
                    idummy1 = st.ipthi(i)
                    idummy2 = st.iptrhi(i)
                    st.ipthi(i) = st.ipthi(j)
                    st.iptrhi(i) = st.iptrhi(j)
                    st.ipthi(j) = idummy1
                    st.iptrhi(j) = idummy2
                    iswitch = 1
                End If
            Next
            If (iswitch <> 0) OrElse (gap > 1) Then Continue Do
            Exit Do
        Loop
    End Sub

    Public Function iwhich(ByVal i As Integer) As Integer
        Return 3
    End Function

    ''' <summary>
    ''' e2m 1 converts feet to metres and 2 metres to feet, at 1200/3937 metres per foot; any other
    ''' value returns x unchanged.
    ''' </summary>
    Public Function convert(ByVal x As Double) As Double
        ' Convert feet to meters if need be
        Select Case comm.e2m
            Case 1 : Return x * 1200 / 3937 ' Convert from feet to meters
            Case 2 : Return x * 3937 / 1200 'Convert from meters to feet
            Case Else : Return x
        End Select
    End Function

    ''' <summary>
    ''' Formats an azimuth as a quadrant bearing through aztobr then degree; for example 200° with
    ''' opshun 0 gives S20- 0- 0.00W. numdecimals 16 overrides opshun with 16-decimal seconds.
    ''' </summary>
    Public Function az2brp(ByVal az As Double, ByVal opshun As Integer) As String
        'Converts an angle to degrees-minutes-seconds form (angle is in radians)
        'Call with opshun = 0 for 5 position integer, or 1 for 5 position real, or 2 for 6 position real

        Dim idegre, imin As Integer
        Dim psec, a2 As Double

        Dim ibear1 As String = " "
        Dim ibear2 As String = " "

        a2 = az
        aztobr(a2, ibear1, ibear2)
        degree(idegre, imin, psec, a2)
        If comm.numdecimals = 16 Then
            Return ibear1 & " " & ifmt(idegre, 2) & "-" & ifmt(imin, 2) & "-" & xfmt(psec, 19, 16) & " " & ibear2
        ElseIf (opshun = 0) Then
            Return ibear1 & ifmt(idegre, 2) & "-" & ifmt(imin, 2) & "-" & xfmt(psec, 5, 2) & ibear2
        ElseIf (opshun = 1) Then
            Return ibear1 & " " & ifmt(idegre, 2) & "-" & ifmt(imin, 2) & "-" & xfmt(psec, 5, 2) & " " & ibear2
        Else
            Return ibear1 & " " & ifmt(idegre, 3) & "-" & ifmt(imin, 3) & "-" & xfmt(psec, 6, 2) & " " & ibear2
        End If

    End Function

    ''' <summary>
    ''' Formats an angle as degrees-minutes-seconds without quadrant letters, folded into 0 to 360
    ''' by degree.
    ''' </summary>
    Public Function az2prt(ByVal az As Double, ByVal opshun As Integer) As String
        'Converts an angle to degrees-minutes-seconds form (angle is in radians)
        'Call with opshun = 0 for 5 position integer, or 1 for 6 position real

        Dim idegre, imin As Integer
        Dim psec As Double

        degree(idegre, imin, psec, az)
        If comm.numdecimals = 16 Then
            Return ifmt(idegre, 3) & "-" & ifmt(imin, 2) & "-" & xfmt(psec, 19, 16)
        ElseIf (opshun = 0) Then
            Return ifmt(idegre, 3) & "-" & ifmt(imin, 2) & "-" & xfmt(psec, 5, 2)
        Else
            Return ifmt(idegre, 4) & "-" & ifmt(imin, 3) & "-" & xfmt(psec, 6, 2)
        End If

    End Function

    Public Sub print_it_in_hex(ByVal x As Double)
        Return
    End Sub

    ''' <summary>
    ''' Pads with leading spaces to nbytes; a longer number is returned whole, never cut. Example:
    ''' ifmt(42, 5) is three spaces then 42.
    ''' </summary>
    Public Function ifmt(ByVal i As Integer, ByVal nbytes As Integer) As String
        'Format an integer with nbytes right justified

        Dim s As String = CStr(i)
        Dim n As Integer = Len(s)

        If n < nbytes Then
            Return Space(nbytes - n) & s
        Else
            Return s
        End If

    End Function

    ''' <summary>
    ''' FormatNumber is asked for a leading zero, no parentheses and no digit grouping, and the text
    ''' is then left-padded to nbytes.
    ''' </summary>
    Public Function xfmt(ByVal x As Double, ByVal nbytes As Integer, ByVal ndec As Integer) As String
        ' Format a double precision number, right justified with
        ' nbytes and ndec decimal points.

        If (ndec > 9) Then Return xfmt2(x, nbytes, ndec)
        Dim s As String = FormatNumber(x, ndec, TriState.True, TriState.False, TriState.False)
        Dim i As Integer = Len(s)
        If (i < nbytes) Then
            ' Pad on left with spaces
            Return Space(nbytes - i) & s
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Formats the integer and fractional parts separately: the fraction is formatted without its
    ''' leading zero and the integer part is put in front. Example: -2.25 with 12 decimals gives y
    ''' -2 and fraction .25, so -2.250000000000.
    ''' </summary>
    Public Function xfmt2(ByVal x As Double, ByVal nbytes As Integer, ByVal ndec As Integer) As String
        Dim s As String
        Dim i, y As Integer
        Dim z As Double

        y = CInt(Fix(x)) : z = Abs(x) - Abs(y)
        s = FormatNumber(z, ndec, TriState.False, TriState.False, TriState.False)
        ' If rounding lifts the fraction to 1 the text starts with 1, and the whole value is then
        ' formatted in one piece so the carry reaches the integer part.
        If (Left(s, 1) <> "1") Then
            ' Fix of a value between -1 and 0 is 0, which has no minus sign, so -0 is written
            ' explicitly.
            If (x < 0) And (y = 0) Then
                s = "-0" & s
            Else
                s = CStr(y) & s
            End If
        Else
            s = FormatNumber(x, ndec, TriState.True, TriState.False, TriState.False)
        End If

        i = Len(s)
        If i < nbytes Then
            Return Space(nbytes - i) & s
        Else
            Return s
        End If
    End Function

    ''' <summary>
    ''' Raises x to the power i by repeated multiplication starting from x times x; ipow(2, 3) is 8.
    ''' </summary>
    Public Function ipow(ByVal x As Double, ByVal i As Integer) As Double
        Dim j As Integer
        Dim result As Double

        result = x * x
        If i > 2 Then
            For j = 3 To i
                result = result * x
            Next
        End If
        Return result
    End Function

    Public Function square(ByVal x As Double) As Double
        Return x * x
    End Function

    ''' <summary>
    ''' Trims and collapses every run of spaces to one before splitting, so no empty entries appear
    ''' between words: "  A   B " gives A and B.
    ''' </summary>
    Public Function split2(ByVal s As String) As String()
        s = Trim(s)
        While InStr(s, "  ") > 0
            s = Replace(s, "  ", " ")
        End While
        Return Split(s, " ")
    End Function

    ''' <summary>
    ''' Point store: iptr maps numbers up to MAXPTS to slots, ipthi/iptrhi hold pairs for larger
    ''' numbers with numhi in use, and ystore/xstore hold coordinates by slot. nextst is the last
    ''' slot handed out; slot 0 is never used because 0 means absent.
    ''' </summary>
    Public Class st
        Public Shared numhi, nextst As Integer
        Public Shared ipthi(MAXPTS), iptrhi(MAXPTS), iptr(MAXPTS) As Integer
        Public Shared ystore(MAXPTS), xstore(MAXPTS) As Double
    End Class

    ''' <summary>
    ''' Saved curves indexed 1 to 50, one array per comc field; npc2 equal to NOINIT marks an empty
    ''' slot.
    ''' </summary>
    Public Class cv
        Public Shared sgn2(50), r2(50), aa2(50), ba2(50), stapc2(50), spt2(50) As Double
        Public Shared apc2(50), apt2(50) As Double
        Public Shared npc2(50), npt2(50), nc2(50), nb2(50) As Integer
        Public Shared sb2(50), npi2(50) As Double
    End Class

End Module
