''' <summary>
''' One short test for each batch job: a .in job run as a user runs it, the report or the file it
''' writes read back.
''' </summary>
Public Class BatchJobTests

    <Fact>
    Sub RunsAJobWithHeadingEchoCommentsErrorsAndDecimals()
        ' Job.Run turns each pipe into a line feed, so every piece is one record of job.in. XYZ is
        ' no command code, so it is echoed as a comment with an error, and DEC 2 cuts the printed
        ' decimals to two.
        Dim r As String = Job.Run("* first job|XYZ 1|STR 1 0 0|STR 2 3 4|DEC 2|IAZ 1 2|EOJ|DIS 1 2|EOR|DIS 3 4")
        Assert.Contains(" COGOWIN4 20111011  Sample State Highway Agency", r)
        Assert.Contains(" * first job", r)
        Assert.Contains("   ** ERROR ** Invalid command code - comment assumed", r)
        ' Point 2 is 3 north and 4 east of point 1 at the origin, so the distance is 5 and the
        ' azimuth from north is atan(4/3), about 53.13 degrees.
        Assert.Contains(" dist=        5.00    az=  53-  7- 48.37", r)
        ' The error follows the DIS echo at once because the job ended by EOJ no longer holds
        ' point 1.
        Assert.Contains(" DIS 1 2" & vbCrLf & "   ** ERROR **   Undefined point: 1", r)
        ' EOR stops reading, so later records are neither echoed nor run.
        Assert.DoesNotContain("DIS 3 4", r)
        ' The two errors counted are the invalid code and the undefined point.
        Assert.Contains("         Number of errors = 2", r)
    End Sub

    <Fact>
    Sub StoresListsAndDumpsPointsThatReadBack()
        ' The record "2 1100 2100" has no code and is read as another STR. RED leaves point 3 with
        ' the coordinates of point 2, and DMP writes STR records to job.dmp.
        Dim r As String = Job.Run("STR 1 1000 2000|2 1100 2100|RED 2 3|DMP 1 3 1|EOJ")
        Assert.Contains("      3           1100.0000           2100.0000", r)
        Dim dmp As String = Job.Side("job.dmp")
        Assert.Contains("STR      3       1100.000000000000       2100.000000000000", dmp)
        ' The dump is itself a job, so CLR after it undoes what it stored.
        r = Job.Run(dmp & "|CLR|DIS 1 3|EOJ")
        Assert.Contains("   ** ERROR **   Undefined point: 1", r)
        ' Run alone, the dump restores points 1 and 3, which differ by 100 in both coordinates, so
        ' they are 100·√2 = 141.4214 apart.
        r = Job.Run(dmp & "|DIS 1 3|EOJ")
        Assert.Contains("   Dist=      141.4214", r)
    End Sub

    <Fact>
    Sub MeasuresDistanceAzimuthBearingAndAngle()
        ' Coordinates are north then east. Point 2 is 100 east of 1 and point 3 is 100 north of 1,
        ' so 1 to 2 has azimuth 90. Going from 2 to 3 runs 100 north and 100 west, N 45 W. The
        ' angle at 1, turned clockwise from 2 to 3, is 0 − 90, which is 270.
        Dim r As String = Job.Run("STR 1 0 0|2 0 100|3 100 0|DIS 1 2|IAZ 1 2|IBR 2 3|ANG 2 1 3|EOJ")
        Assert.Contains("   From pt.     1 to pt.     2   Dist=      100.0000", r)
        Assert.Contains("    az=  90-  0-  0.00", r)
        Assert.Contains("    br= N  45-  0-  0.00 W", r)
        Assert.Contains(" Pts.      2      1      3    Ang= 270-  0-  0.00", r)
    End Sub

    <Fact>
    Sub LocatesPointsWithSouthAzimuthsTurned()
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|LAZ 1 10 50 45 0 0|LBR 1 11 50 2 45 0 0|" &
                                  "LAN 2 1 12 50 90 0 0|LDF 2 1 13 50 90 0 0|LLN 1 10 14 100|SOU|LAZ 1 15 50 180 0 0|NOR|LAZ 1 16 50 180 0 0|EOJ")
        Assert.Contains("     10           1035.3553           1035.3553", r)
        Assert.Contains("     11            964.6447           1035.3553", r)
        Assert.Contains("     12            950.0000           1000.0000", r)
        Assert.Contains("     13           1050.0000           1000.0000", r)
        Assert.Contains("     14           1070.7107           1070.7107", r)
        ' Under SOU an azimuth of 180 points north, so point 15 lands where 13 did. After NOR the
        ' same record points south again.
        Assert.Contains("     15           1050.0000           1000.0000", r)
        Assert.Contains("     16            950.0000           1000.0000", r)
    End Sub

    <Fact>
    Sub ParallelsAndIntersectsLinesAndTangents()
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|3 1100 1100|4 1100 1000|5 1050 1050|PLN 1 2 10 13 14|PIN 15 1 3 2 4|" &
                                  "AIN 16 1 45 0 0 2 0 0 0|BIN 17 1 N 45 0 0 E 2 N 0 0 0 W|TAN 24 5 50 25 3 20 1 1|EOJ")
        Assert.Contains("     14            990.0000           1100.0000", r)
        Assert.Contains("     15           1050.0000           1050.0000", r)
        Assert.Contains("     16           1100.0000           1100.0000", r)
        Assert.Contains("     17           1100.0000           1100.0000", r)
        ' TAN joins the circle of radius 50 about point 5 to the circle of radius 20 about point
        ' 3. The centres are 70.7107 apart, so the tangent is √(5000 − 30²) = √4100 = 64.0312.
        Assert.Contains("   From pt.    24 to pt.    25 dist=         64.0312", r)
    End Sub

    <Fact>
    Sub IntersectsArcsAndLocatesArcPointsAndCentres()
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|3 1100 1100|5 1050 1050|ALP 20 5 50 1 2 2|ALA 21 5 50 1 90 0 0 1|" &
                                  "AA 23 5 50 2 100 3|ARC 30 5 20 78.5398|CEN 31 1 2 -50|EOJ")
        Assert.Contains("     20           1000.0000           1050.0000", r)
        Assert.Contains("     21           1000.0000           1050.0000", r)
        ' Point 23 is 50 from centre 5 and 100 from point 2, so it is one of the two crossings of
        ' those circles.
        Assert.Contains("     23           1095.5719           1070.5719", r)
        ' The arc 78.5398 is a quarter of the radius-50 circle, so ARC carries point 20 from due
        ' south of 5 round to due west of it.
        Assert.Contains("     30           1050.0000           1000.0000", r)
        Assert.Contains("   Center     5   radius=         50.0000   arc=         78.5398", r)
        Assert.Contains("     31           1000.0000           1050.0000", r)
    End Sub

    <Fact>
    Sub KeepsCurrentAndTotalArea()
        ' Triangle 1, 2, 3 is 5000. SPL adds the half circle of radius 50 on chord 1–2, which is
        ' 3926.9908, for 8926.9908 in all; 8926.9908/43560 = 0.204936 acres.
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|3 1100 1100|ARB 1 2 3 1|SPL 1 2 50 1|AST 1000|MUA 3|TOA|TOA|EOJ")
        Assert.Contains("     3     1        141.4214  S 45- 0- 0.00 W        1000.0000        1000.0000", r)
        Assert.Contains("   Area=       8926.9908 sq.ft.        0.204936 acres", r)
        ' AST sets 1000 and MUA multiplies it by 3.
        Assert.Contains("   Area=       3000.0000 sq.ft. =      0.068871 acres", r)
        Assert.Contains("   Total area=      11926.9908 sq.ft. =      0.273806 acres", r)
        ' The first TOA prints 8926.9908 + 3000 and the second prints zero, so printing the total
        ' clears it.
        Assert.Contains("   Total area=          0.0000 sq.ft. =      0.000000 acres", r)
    End Sub

    <Fact>
    Sub ComputesASimpleCurveAndATangentOffset()
        ' Point 2 is the PC and 3 the PI. A degree of curve of 180/π gives radius 100, so for
        ' delta 90, T = 100·tan 45 = 100 and L = 100·π/2 = 157.0796. The right-hand centre 5 lies
        ' 100 east of the PC.
        Dim r As String = Job.Run("STR 1 1000 1000|2 1100 1000|SC 1 1 2 3 4 57.29577951308232 90 0 0 1 5 10+00|TOF 1 6 50|EOJ")
        Assert.Contains("   Tangent T=      100.0000  L=      157.0796", r)
        Assert.Contains("      4           1200.0000           1100.0000    npt ", r)
        Assert.Contains("      5           1100.0000           1100.0000    nc  ", r)
        ' TOF goes 50 up the back tangent from the PC, then out to the curve by 100 − √(100² −
        ' 50²) = 13.3975.
        Assert.Contains("      6           1150.0000           1013.3975", r)
    End Sub

    <Fact>
    Sub StationsAnAlignmentOfTwoCurves()
        ' Curve 2 starts 200 past the PT of curve 1 at 11+57.08, so its PC is 13+57.08 and its PT
        ' comes 157.08 later. It turns left about (1300,1300).
        Dim r As String = Job.Run("STR 1 1000 1000|2 1100 1000|SC 1 1 2 3 4 57.29577951308232 90 0 0 1 5 10+00|STR 11 1200 1300|" &
                                  "SC 2 4 11 12 13 57.29577951308232 90 0 0 -1 14|ALN 1 2|CPA 20 14+00|COF 21 10+78.54 10|" &
                                  "STR 30 1150 1150|SFC 30 31|OFA 5 40|ES 100 50|EOJ")
        Assert.Contains("   Curve   2   PC sta=   13+57.08   PT sta=   15+14.16", r)
        ' Station 14+00 is 42.92 into curve 2, an angle of 0.4292 radians at radius 100. The point
        ' is therefore at 1300 − 100·cos and 1300 + 100·sin of that angle.
        Assert.Contains("     20           1209.0703           1341.6147", r)
        ' Station 10+78.54 is the middle of curve 1. An offset of 10 to the right of this
        ' right-hand curve lies at radius 90 from centre (1100,1100).
        Assert.Contains("     21           1163.6397           1036.3605", r)
        ' Point 30 lies 50 east of the PT along the tangent line and 50 south of that line, so its
        ' station is 11+57.08 + 50, offset 50.
        Assert.Contains("   Pt.    30  sta=   12+07.08  offset=       50.0000", r)
        ' The OFA point at the PT station is offset 5 to the right, 5 south of (1200,1100).
        Assert.Contains("     41           1195.0000           1100.0000    sta    11+57.08", r)
        ' Point 55 falls at 15+00, which is 142.92 into curve 2.
        Assert.Contains("     55           1285.8880           1398.9992    sta    15+00.00", r)
    End Sub

    <Fact>
    Sub DividesLinesArcsAndAreas()
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|3 1100 1100|4 1100 1000|5 1050 1100|DLE 1 2 4 10|DAE 2 5 3 2 20|DA 30 7500 2 3 4 1 2|EOJ")
        Assert.Contains("     12           1000.0000           1075.0000", r)
        Assert.Contains("   Part length=       25.0000", r)
        Assert.Contains("     20           1050.0000           1050.0000", r)
        ' DA leaves 7500 of the square on one side of a line from point 1 to point 30 on side 2–3.
        ' The triangle 1, 2, 30 cut off is 100·50/2 = 2500 of the 10000.
        Assert.Contains("     30           1050.0000           1100.0000", r)
        Assert.Contains("   Area=       7500.0000 sq.ft.", r)
    End Sub

    <Fact>
    Sub AdjustsATraverseByTheCompassRule()
        ' The closing course is 100.1 due south, so the traverse misses point 1 by 0.1 at azimuth
        ' 180 over 400.1 of length. That is a precision of 400.1/0.1 = 4001.
        Dim r As String = Job.Run("STR 1 1000 1000|AAS 1 1|2 100 90 0 0|3 100 0 0 0|4 100 270 0 0|1 100.1 180 0 0|EOJ")
        Assert.Contains("   Misclosure dist=        0.1000  az= 180-  0-  0.00  length=      400.1000", r)
        Assert.Contains("   Precision 1:4001", r)
        ' Point 3 is 200 of the 400.1 along, so the compass rule moves it north by about half the
        ' 0.1 misclosure, to 1100.0500.
        Assert.Contains("      3           1100.0500           1100.0000", r)
    End Sub

    <Fact>
    Sub GivesProfileElevations()
        ' Grades of +2% and −2% over a length of 400 put the BVC 200 back, at 8+00, with elevation
        ' 100 − 4 = 96.
        Dim r As String = Job.Run("STR 1 0 0|2 0 100|VS 1 10+00 100 2 -2 400|VE 1 9+00|OE 1 10+00 12 -2|CD 1|SL 1 2 100 105|EOJ")
        Assert.Contains("   BVC sta=    8+00.00  elev=     96.0000", r)
        ' At 9+00, which is 100 into the curve, the elevation is 96 + 2 − 0.04·100²/800 = 97.5.
        ' The grade falls from 2% by 4·100/400, to 1%.
        Assert.Contains("   Sta     9+00.00  elev=     97.5000  grade=   1.0000%", r)
        ' OE takes the curve elevation of 98 at 10+00 and drops 12 at −2%, which is 0.24, to
        ' 97.76.
        Assert.Contains("elev=     97.7600", r)
        ' The crest is where the grade reaches zero, 2·400/4 = 200 into the curve.
        Assert.Contains("   High point sta=   10+00.00  elev=     98.0000", r)
        ' SL rises 5 over 100 between the two given elevations, so the grade is 5% and the slope
        ' length is √(100² + 5²).
        Assert.Contains("grade=   5.0000%  slope length=      100.1249", r)
    End Sub

    <Fact>
    Sub FitsSpiralCurveSpiralThroughSC()
        ' Degree 4 gives R = 5729.578/4 = 1432.39. The 200 spiral from point 2 therefore ends 200
        ' − 200³/(40R²) = 199.9025 along the north tangent and 200²/(6R) = 4.6526 to the right.
        Dim r As String = Job.Run("STR 1 0 0|2 1000 0|S/S 1 1 2 3 4 200 4 1|COP 5 100|FA 100 1 2 4 200 200 40 0 0 1|IAZ 2 107|EOJ")
        Assert.Contains("      4           1199.9025              4.6526    nsc ", r)
        ' COP at 100 gives an offset of 100³/(6·R·200) = 0.5818.
        Assert.Contains("      5           1099.9970              0.5818", r)
        Assert.Contains("   Tangent T=      410.7325  L=      800.0000", r)
        Assert.Contains("   From pt.     2 to pt.   107 dist=      621.7561", r)
        Assert.Contains("    az=  40-  0-  0.00", r)
        ' In metric the fitted spirals close on the same tangent too.
        r = Job.Run("MET|STR 1 0 0|2 1000 0|FA 100 1 2 4 200 200 40 0 0 1|IAZ 1 101|IAZ 2 107|EOJ")
        ' Point 101 lies 739.8803 from point 1, which is 260.1197 short of point 2. Point 107 lies
        ' the same 260.1197 past point 2 on the azimuth-40 tangent.
        Assert.Contains("   Pt.     1 to pt.   101 dist=      739.8803    az=   0-  0-  0.00", r)
        Assert.Contains("   Pt.     2 to pt.   107 dist=      260.1197    az=  40-  0-  0.00", r)
    End Sub

    <Fact>
    Sub DescribesLotsAndParcels()
        ' The P arc about point 5 adds the half circle of radius 50 beyond side 2–3, giving 10000
        ' + 3926.9908. The parcel's M arc subtracts it instead, leaving 6073.0.
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|3 1100 1100|4 1100 1000|5 1050 1100|LOT 1 2 P 5 3 4 1|" &
                                  "PARCEL 12 100 3+50|John Smith|Section 1|Sheet 2|1 2 M 5 3 4 1|EOJ")
        Assert.Contains("   Arc center     5   radius=         50.0000   length=        157.0796", r)
        Assert.Contains("   Area=      13926.9908 sq.ft. =      0.319720 acres", r)
        Assert.Contains("contains an area of 6,073.0 square", Job.Side("parcel.out"))
    End Sub

    <Fact>
    Sub ConvertsUnits()
        ' E2M takes the input that follows in feet and stores metres: 1000 feet becomes 304.8006,
        ' and the 100 of LAZ becomes 30.4801. M2E turns 304.8 metres back into 999.998 feet.
        Dim r As String = Job.Run("E2M|STR 1 1000 1000|LAZ 1 2 100 90 0 0|STR 4 0 0|5 0 100|6 100 0|AR 4 5 6 4|M2E|STR 3 304.8 304.8|EOJ")
        Assert.Contains("      2            304.8006            335.2807", r)
        Assert.Contains("      3            999.9980            999.9980", r)
        ' The right triangle 4, 5, 6 is 5000 sq ft, which is 464.5171 sq m or 0.046452 hectares.
        Assert.Contains("   Area=        464.5171 sq. m. =      0.046452 hectares", r)
        Assert.Contains("   Area=       5000.0000 sq.ft. =      0.114784 acres", r)
    End Sub

    <Fact>
    Sub EjectsAndSkipsLines()
        Dim r As String = Job.Run("EJT|CR 3|EOJ")
        ' EJT writes a form feed on a line of its own after its echo, and CR 3 leaves blank lines
        ' after its echo.
        Assert.Contains(" EJT" & vbCrLf & Chr(12) & vbCrLf, r)
        Assert.Contains(" CR 3" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & vbCrLf, r)
    End Sub

    <Fact>
    Sub WritesTheMicroStationFile()
        Job.Run("* before|MIC|* survey|STR 1 10 20|LAZ 1 2 10 0 0 0|EOJ")
        Dim ucm As String = Job.Side("job.ucm")
        ' Only records after MIC reach job.ucm. The comment is written upper-cased after a
        ' semicolon, LAZ becomes a KEY line with the new point's east and north, and EOJ writes
        ' END. STR writes nothing.
        Assert.Equal(";* SURVEY" & vbCrLf & " KEY 'XY=,20, 20' ;LAZ 1 2 10 0 0 0" & vbCrLf & " END" & vbCrLf, ucm)
    End Sub

    <Fact>
    Sub PlotsToHpgl()
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|3 1100 1100|5 1050 1100|SCL 900 900 100 10 10|PLT 1 2 3|PLC 2 3 5|EOJ")
        ' SCL puts (900,900) at the page origin at 100 feet per inch, so point 3 at (1100,1100) is
        ' 2 inches each way.
        Assert.Contains("   Plot point     3    y=    2.00 in      x=    2.00 in", r)
        Dim hpgl As String = Job.Side("cogoplt.hpgl")
        Assert.Contains("LB3", hpgl)
        ' HPGL counts 1016 units to the inch. Centre 5 is 1.5 in up and 2 in across, so the arc
        ' about it is AA 2032, 1524, sweeping 180.
        Assert.Contains(" AA  2032,  1524, 180.0 PU", hpgl)
    End Sub

    <Fact>
    Sub AutoplotRecordsAndReplays()
        ' APL 1 writes each located line as a PLT record in cogoauto.txt, ahead of the user's own
        ' PLT. The recording is plotted even though no SCL is given.
        Dim r As String = Job.Run("APL 1|STR 1 1000 1000|2 1000 1100|LAZ 1 3 100 0 0 0|PLT 1 2 3|AIN 16 1 45 0 0 2 0 0 0|EOJ")
        Assert.Contains("   Plot point     2    y=    2.50 in      x=    5.00 in", r)
        Assert.Contains("PLT       1      3" & vbCrLf & "PLT 1 2 3", Job.Side("cogoauto.txt"))
        ' An intersection records both of its lines.
        Assert.Contains("PLT       1     16" & vbCrLf & "PLT       2     16", Job.Side("cogoauto.txt"))
        Assert.Contains("LB2", Job.Side("cogoplt.hpgl"))
        ' Nothing recorded: nothing is plotted, and the job still ends.
        Assert.Contains("         Number of errors = 0", Job.Run("APL 1|EOJ"))
    End Sub

    <Fact>
    Sub AsksForMissingFilesWithDialogs()
        ' This run only provides a fresh Job.Dir for the files below.
        Job.Run("EOJ")
        Dim infile As String = IO.Path.Combine(Job.Dir, "asked.in")
        Dim outfile As String = IO.Path.Combine(Job.Dir, "asked.txt")
        IO.File.WriteAllText(infile, "STR 1 0 0" & vbLf & "STR 2 30 40" & vbLf & "DIS 1 2" & vbLf)
        ' The first dialog gets the input name and the second the output name. The combo box with
        ' DropDown style is taken as the file name box.
        Dim names As New Queue(Of String)({infile, outfile})
        Job.Answering(Sub() mainbatch({}),
                      Sub(d)
                          Dim all As New List(Of Windows.Forms.Control)(d.Controls.Cast(Of Windows.Forms.Control))
                          all.OfType(Of Windows.Forms.ComboBox).First(Function(c) c.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown).Text = names.Dequeue()
                          all.OfType(Of Windows.Forms.Button).First(Function(b) b.Text = "Open").PerformClick()
                      End Sub)
        ' An empty queue shows that both dialogs opened and were answered.
        Assert.Empty(names)
        ' Points 1 and 2 are 30 and 40 apart on the two axes, so the distance is 50.
        Assert.Contains("   Dist=       50.0000", IO.File.ReadAllText(outfile))
    End Sub

End Class
