''' <summary>
''' The rules the jobs rest on: record decoding, the point store, the dump, lot areas, curves and
''' stations, traverses, profiles and the side files, each with its error paths.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' These are the corners of a 100-foot square, north then east: from 1 east to 2, north to 3,
    ''' then west to 4. The trailing pipe lets each test append its records.
    ''' </summary>
    Private Const Square As String = "STR 1 1000 1000|2 1000 1100|3 1100 1100|4 1100 1000|"

    <Fact>
    Sub Check_MatchesLongNamesAndAliasesAndKeepsTheCodeForDataLines()
        ' Long names run as their short codes. LOCATE/AZIMUTH puts 10 at 100 north of point 1, on
        ' corner 4, and INVERSE/BEARING reports N 0 E. LOTS/COMP takes its last points from the
        ' next, code-less record.
        Dim r As String = Job.Run(Square & "LOCATE/AZIMUTH 1 10 100 0 0 0|INVERSE/BEARING 1 10|STO 11 5 5|LOTS/COMP 1 2 3|4 1|*|12 7 7|IAZ 1 12|EOJ")
        Assert.Contains("     10           1100.0000           1000.0000", r)
        Assert.Contains("    br= N   0-  0-  0.00 E", r)
        Assert.Contains("   Area=      10000.0000 sq.ft.", r)
        ' The code-less record after the comment stores point 12 at (7,7), which is 993·√2 =
        ' 1404.3141 from point 1 at azimuth 225.
        Assert.Contains(" dist=     1404.3141    az= 225-  0-  0.00", r)
    End Sub

    <Fact>
    Sub Decode_ReadsBearingsSignsAndRejectsBadNumbers()
        ' N 30 W for 100 from point 1 gives 86.6025 north and 50 west, and S 30 E is its mirror.
        ' The value −0 30 0 is −0.5 degree, giving 99.9962 north and 0.8727 west, so the sign
        ' holds even on a zero degree field.
        Dim r As String = Job.Run("STR 1 1000 1000|LBR 1 2 100 N 30 0 0 W|LBR 1 3 100 S 30 0 0 E|LAZ 1 4 100 -0 30 0|" &
                                  "LAZ 1 5 100 1.2.3 0 0|LBR 1 6 100 N 30 0 0 N|LAZ 1 7 D 1 2 -A 1 2|LBR 1 8 100 N -0 30 0 E|" &
                                  "STR 12 1100 1000|13 1000 1100|AIN 14 12 G 12 1 13 13 0 0 0|EOJ")
        Assert.Contains("      2           1086.6025            950.0000", r)
        Assert.Contains("      3            913.3975           1050.0000", r)
        Assert.Contains("      4           1099.9962            999.1273", r)
        Assert.Contains(" ** ERROR ** Invalid number or character", r)
        Assert.Contains(" ** ERROR ** Invalid bearing", r)
        ' D 1 2 takes the 100 between points 1 and 2, and −A 1 2 negates their azimuth of 330 to
        ' 30.
        Assert.Contains("      7           1086.6025           1050.0000", r)
        Assert.Contains("      8           1099.9962            999.1273", r)
        ' G turns three point numbers into the three values of an angle, and the rest stays in place.
        Assert.Contains("     14           1100.0000           1100.0000", r)
        ' Records that fail store nothing.
        Assert.DoesNotContain("      5  ", r)
        Assert.DoesNotContain("      6  ", r)
    End Sub

    <Fact>
    Sub Store_RejectsBadNumbersWarnsOnMovesAndSortsHighNumbers()
        ' Point numbers 0 and 1000000 are refused. Points 15000 and 20000 are stored out of order,
        ' yet the dump lists 15000 first.
        Dim r As String = Job.Run("STR 0 1 1|STR 1000000 1 1|STR 20000 2 2|STR 15000 1 1|STR 15000 1 1.00001|STR 15000 3 3|DMP 10001 999999 1|EOJ")
        Assert.Contains("   ** ERROR **   Invalid point number: 0", r)
        Assert.Contains("   ** ERROR **   Invalid point number: 1000000", r)
        ' Storing point 15000 again elsewhere raises a warning that quotes its earlier
        ' coordinates.
        Assert.Contains("   ** Warning ** point 15000 previously stored at         1.0000        1.0000", r)
        Assert.Contains("         Number of warnings = 1", r)
        Assert.Matches("15000 +3\.0+ +3\.0+\r\n +20000 ", r)
        ' Read back from the dump, 15000 at (3,3) and 20000 at (2,2) are √2 apart.
        r = Job.Run(Job.Side("job.dmp") & "|DIS 15000 20000|EOJ")
        Assert.Contains("   Dist=        1.4142", r)
    End Sub

    <Fact>
    Sub Dump_CurvesReadBackAsTheSameCurves()
        ' A left curve with sign −1, dumped as a DC record and read back, keeps its sign, radius
        ' 100, delta 90 and length. Its centre is west of the PC, so TOF 50 lands 13.3975 west, at
        ' 986.6025, and the centre-to-PT azimuth is 0.
        Dim r As String = Job.Run("STR 1 1000 1000|2 1100 1000|SC 1 1 2 3 4 57.29577951308232 90 0 0 -1 5 10+00|DMP 1 5 1 1 1|EOJ")
        Dim dmp As String = Job.Side("job.dmp")
        Assert.Contains("DC     1     2    1000.0000 -1.0     4    1157.0796     5      -1.0000", dmp)
        Dim back As String = Job.Run(dmp & "|DMP 1 5 0 1 1|TOF 1 6 50|EOJ")
        Assert.Contains("   Curve   1  Sign=-1  R=      100.0000  Delta=  90-  0-  0.00  L=      157.0796", back)
        Assert.Contains("                         Azimuth C-PT =   0- 0- 0.00", back)
        Assert.Contains("      6           1150.0000            986.6025", back)
    End Sub

    <Fact>
    Sub Lot2_AddsOrSubtractsMinorAndMajorSegmentsEitherWayRound()
        ' Centre 6 is 70.7107 from points 2 and 3 and sees them 90 degrees apart. The minor
        ' segment is 2500·(π/2 − 1) = 1426.9908: P adds it and M subtracts it. −P adds the major
        ' segment, the whole circle of 15707.9633 less 1426.9908, whose arc is 70.7107·3π/2 =
        ' 333.2162.
        Dim r As String = Job.Run(Square & "6 1050 1050|LOT 1 2 P 6 3 4 1|LOT 1 2 M 6 3 4 1|LOT 1 2 -P 6 3 4 1|LOT 1 4 3 P 6 2 1|EOJ")
        Assert.Contains("   Area=      11426.9908 sq.ft.", r)
        Assert.Contains("   Area=       8573.0092 sq.ft.", r)
        Assert.Contains("   Area=      24280.9725 sq.ft.", r)
        Assert.Contains("   Arc center     6   radius=         70.7107   length=        333.2162", r)
        ' Running the lot the other way round with P gives the same 11426.9908, so that area
        ' appears twice.
        Assert.Equal(2, r.Split({"   Area=      11426.9908"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Sub Lots_RejectAdjacentCentresAndUnequalRadiiThenStartAfresh()
        ' Arc 2 to 4 about point 5 has radii 50 and 111.8034, hence the radii error. The next
        ' record then starts a new lot, which is the plain square at 10000.
        Dim r As String = Job.Run(Square & "5 1050 1100|6 1050 1050|LOT 1 2 P 5 P 6 3 1|LOT 1 2 P 6|3 1|LOTS 1 2 P 5 4 1|1 2 3 4 1|" &
                                  "PARCEL 12 100 3+50|Owner|Section|Sheet|1 2 P 5 P 6 3 1|EOJ")
        Assert.Contains("   ** ERROR ** Center points 5 and 6 are adjacent", r)
        Assert.Contains("   ** ERROR ** Diff. in radii greater than 0.0005", r)
        ' Triangle 1, 2, 3 is 5000, and the P arc about point 6 adds 1426.9908.
        Assert.Contains("   Area=       6426.9908 sq.ft.", r)
        Assert.Contains("   Area=      10000.0000 sq.ft.", r)
        ' In a parcel the adjacent-centres error ends the parcel, so the next echo is EOJ.
        Assert.Contains("   ** ERROR ** Center points 5 and 6 are adjacent" & vbCrLf & vbCrLf & " EOJ", r)
    End Sub

    <Fact>
    Sub RailroadParcel_TiesThePointOfBeginningFromTheRailroadPoint()
        ' The railroad point 60 lies 100 due south of point 1, so the tie from it runs N 0.
        Job.Run(Square & "60 900 1000|RR PARCEL 12 100 3+50|60 12+00,Erie Railroad,Map 5|John Smith|Section 1|Sheet 2|1 2 3 4 1|EOJ")
        Assert.Contains("of Beginning is also located N00", Job.Side("parcel.out"))
    End Sub

    <Fact>
    Sub Curves_DefinedFromARadiusCheckSignsChordsAndRadii()
        ' PC 2, PT 4 and centre 7 are all 100 apart, so DC 3 is a quarter circle ending at
        ' 11+57.08. Radius 50 fails because chord 2–4 is 141.42. Centre 8 is 200 from point 2 but
        ' 141.42 from point 4. TOF 150 exceeds the radius of 100, and curve 9 was never defined.
        Dim r As String = Job.Run("STR 2 1100 1000|4 1200 1100|8 1300 1000|DC 3 2 10+00 100 4 0 7 1|DC 4 2 10+00 50 4 0 9 1|" &
                                  "DC 5 2 10+00 -1 4 0 8 1|DC 6 2 10+00 100 4 0 9 2|TOF 3 10 150|TOF 9 10 50|EOJ")
        Assert.Contains("      7           1100.0000           1100.0000", r)
        Assert.Contains("   PC sta=   10+00.00   PT sta=   11+57.08", r)
        Assert.Contains("   ** ERROR ** Distance between 2 points is greater than 2*radius", r)
        Assert.Contains("   ** ERROR ** Diff. in radii greater than 0.0005", r)
        Assert.Contains("   ** ERROR ** Sign not = 1 or -1", r)
        Assert.Contains("   ** ERROR ** Distance greater than radius", r)
        Assert.Contains("   ** ERROR **   Undefined curve: 9", r)
    End Sub

    <Fact>
    Sub Pa2_PlotsADefinedCurveWithItsTangentsAndStations()
        ' The trailing 8 stores the PI where the north tangent from point 2 meets the tangent
        ' running back from point 4.
        Dim r As String = Job.Run("STR 2 1100 1000|4 1200 1100|DC 3 2 10+00 100 4 0 7 1 8|SCL 900 900 100 10 10|PA2 3|EOJ")
        Assert.Contains("      8           1200.0000           1000.0000", r)
        Dim hpgl As String = Job.Side("cogoplt.hpgl")
        ' Here the SCL origin is (900,900), at 100 feet per inch and 1016 units per inch. PC 2
        ' sits at x 1016, y 2032. The pen draws to the PI 1 inch higher, then 1 inch across to the
        ' PT, and the arc about centre 7 is at 2032, 2032.
        Assert.Contains(" PU PA1016,2032  PD PA1016,3048  PR1016,0 ", hpgl)
        Assert.Contains("LB   10+00.00", hpgl)
        Assert.Contains(" AA  2032,  2032,  90.0 PU", hpgl)
        Assert.Contains("LB   11+57.08", hpgl)
    End Sub

    <Fact>
    Sub Stations_UseTheBackTangentOfAnyFirstCurveAndAnAlignmentContinuedOnANumericLine()
        Job.Run("STR 1 1000 1000|2 1100 1000|SC 1 1 2 3 4 57.29577951308232 90 0 0 1 5 10+00|DMP 1 5 1 1 1|EOJ")
        ' A curve read back from the dump has no back point, but its back-tangent azimuth.
        Dim r As String = Job.Run(Job.Side("job.dmp") & "|ALN 1|CPA 20 9+50|SFC 20|EOJ")
        ' Station 9+50 is 50 before the PC, back down the north tangent from (1100,1000).
        Assert.Contains("     20           1050.0000           1000.0000", r)
        Assert.Contains("   Pt.    20  sta=    9+50.00  offset=        0.0000", r)
        ' The code-less 2 continues ALN. Curve 2's PC lies 300 east of curve 1's PT at 11+57.08,
        ' hence 14+57.08. Station 14+00 is 242.92 along that tangent, at east 1342.92.
        r = Job.Run("STR 1 900 1000|2 1000 1000|SC 1 1 2 3 4 57.29577951308232 90 0 0 1 5 10+00|STR 11 1100 1300|12 1100 1400|" &
                    "SC 2 11 12 13 14 57.29577951308232 90 0 0 -1 15|ALN 1|2|CPA 21 14+00|EOJ")
        Assert.Contains("   Curve   2   PC sta=   14+57.08   PT sta=   16+14.16", r)
        Assert.Contains("     21           1100.0000           1342.9204", r)
        Assert.DoesNotContain("ERROR", r)
        ' A fresh run has no alignment for CPA to use.
        r = Job.Run("CPA 20 1|EOJ")
        Assert.Contains("   ** ERROR ** No alignment defined", r)
    End Sub

    <Fact>
    Sub Spirals_FromALongChordKeepTheDegreeOfCurveForSS()
        ' The degree of curve S/L reports for the 300 spiral, just over 4, is the one SS goes on
        ' to use.
        Dim r As String = Job.Run("STR 1 10000 10000|2 10300 10000|4 10599.6712 10010.4638|S/L 1 2 4 3 0 0 0 1|STR 10 10700 10050|SS 11 10 200 0 0 200 500|EOJ")
        Assert.Contains("   Spiral    1 l=      300.0000  dc=   4-  0-  0.03", r)
        Assert.Contains("     11          10597.1959          10010.2058", r)
    End Sub

    <Fact>
    Sub Traverses_TurnBearingsDeflectionsAndSouthAzimuths()
        ' In ABS the number before the angle is the quadrant. Quadrant 1 with 90 runs east, 1 with
        ' 0 runs north, 4 with 90 runs west and 2 with 0 runs south, which closes the square.
        Dim r As String = Job.Run("STR 1 1000 1000|4 1100 1000|ABS 1 1|40 100 1 90 0 0|41 100 1 0 0 0|42 100 4 90 0 0|1 100 2 0 0 0|" &
                                  "ADS 1 4 1|50 100 90 0 0|51 100 -90 0 0|52 100 -90 0 0|1 100 -90 0 0|" &
                                  "SOU|AAS 1 1|60 100 270 0 0|1 100 90 0 0|NOR|ABS 1 1|70 100 5 90 0 0|AAS 1 1|80 50 0 0 0|1 50 180 0 0|EOJ")
        Assert.Contains("     41           1100.0000           1100.0000", r)
        Assert.Contains("     51            900.0000            900.0000", r)
        ' Under SOU the azimuth 270 points east.
        Assert.Contains("     60           1000.0000           1100.0000", r)
        Assert.Contains("   ** ERROR ** Invalid quadrant - 5", r)
        Assert.Contains("     80           1050.0000           1000.0000", r)
        ' Each traverse here closes exactly, and no precision line is expected.
        Assert.DoesNotContain("Precision", r)
    End Sub

    <Fact>
    Sub Profiles_FindCrestAndSagPointsAndTangentElevations()
        ' Curve 1 is a sag from −2% to +2% over 400, with its BVC at 8+00 and elevation 104. The
        ' low point is 200 in, at 104 − 4 + 0.04·200²/800 = 102. Outside the curve VE follows the
        ' tangents: 100 + 2%·300 at 7+00 and 100 + 2%·250 at 12+50.
        Dim r As String = Job.Run("VS 1 10+00 100 -2 2 400|CD 1|VE 1 7+00 12+50|VS 2 10+00 100 2 3 400|CD 2|VE 3 5+00|VS 51 1 1 1 1 1|" &
                                  "VS 4 20+00 500 0 -2 400|CD 4|EOJ")
        Assert.Contains("   Low point sta=   10+00.00  elev=    102.0000", r)
        ' With a zero back grade the crest falls at the BVC, 20+00 − 200.
        Assert.Contains("   High point sta=   18+00.00  elev=    500.0000", r)
        Assert.Contains("   Sta     7+00.00  elev=    106.0000  grade=  -2.0000%", r)
        Assert.Contains("   Sta    12+50.00  elev=    105.0000  grade=   2.0000%", r)
        ' Grades of +2% and +3% never reach zero inside curve 2.
        Assert.Contains("   High or low point falls outside the curve", r)
        Assert.Contains("   ** ERROR ** Undefined vertical curve: 3", r)
        Assert.Contains("   ** ERROR ** Invalid vertical curve number: 51", r)
    End Sub

    <Fact>
    Sub Micro_OpensItsFileOncePerRun()
        ' The second MIC keeps the open file, so both KEY lines remain. KEY gives east then north,
        ' so point 3 is at north 11, east 2.
        Job.Run("MIC|STR 1 1 2|LAZ 1 3 10 0 0 0|MIC|LAZ 1 4 10 90 0 0|EOJ")
        Dim ucm As String = Job.Side("job.ucm")
        Assert.Contains(" KEY 'XY=,2, 11' ;LAZ 1 3 10 0 0 0", ucm)
        Assert.Contains(" KEY 'XY=,12, 1' ;LAZ 1 4 10 90 0 0", ucm)
    End Sub

    <Fact>
    Sub Autoplot_QuietSwitchAndMode0RecordLinesOnly()
        ' The /a argument turns on recording without any APL record. Each stored point gets a PLP
        ' and the LAZ line a PLT.
        Job.Run("STR 1 1000 1000|2 1000 1100|LAZ 1 3 100 0 0 0|EOJ", "/a")
        Assert.Contains("PLP       1" & vbCrLf & "PLP       2" & vbCrLf & "PLP       3" & vbCrLf & "PLT       1      3", Job.Side("cogoauto.txt"))
        Assert.Contains("LB3", Job.Side("cogoplt.hpgl"))
        Job.Run("APL 0|STR 1 1000 1000|2 1000 1100|LAZ 1 3 100 0 0 0|EOJ")
        ' APL 0 records the located line alone, as PLL.
        Assert.Equal("PLL       1      3" & vbCrLf, Job.Side("cogoauto.txt"))
    End Sub

    <Fact>
    Sub Plots_NeedAScaleArcTriplesAndLabelsOnThePage()
        ' PLT before SCL fails, and PLA takes its points in threes, so two points fail.
        Dim r As String = Job.Run("STR 1 1000 1000|2 1000 1100|PLT 1 2|SCL 900 900 100 10 10|PLA 1 2|STR 3 1000 1750|4 1000 950|" &
                                  "LAB 3 0.1 1 90 0 0|THIRTY CHARACTERS OF LABEL TXT|LAB 4 0.1 1 0 0 0|TWENTY-SIX CHARACTERS LONG|EOJ")
        Assert.Contains("   ** ERROR ** Plot not initialized by SCALE command", r)
        Assert.Contains("   ** ERROR ** Number of points must be a multiple of 3", r)
        ' 3 inches of text from 8.5 in runs off the page; 2.6 inches up from the left edge does not.
        Assert.Contains(" THIRTY CHARACTERS OF LABEL TXT" & vbCrLf & "   Plot point     3    y=    1.00 in      x=    8.50 in" & vbCrLf &
                        "   ** ERROR ** Part or all of the label is off the page", r)
        ' The 26-character label at point 4, half an inch across the page, is written as an LB
        ' record.
        Assert.Contains("LBTWENTY-SIX CHARACTERS LONG", Job.Side("cogoplt.hpgl"))
    End Sub

End Class
