Module COGOWIN
    '
    ' ********************************************************************************************
    Public InFileName As String
    Public TempFileName As String
    Public ProgramName As String
    Public PrintFileName As String
    Public Print132Flag As Integer
    '
    '     START: WITH ARGUMENTS RUN THE BATCH JOB, WITHOUT THEM OPEN THE EDITOR
    Sub Main(ByVal args() As String)
        If args.Length > 0 Then
            mainbatch(args)
        Else
            ' The default instance, so that Dialog1's COGOEDIT.Text1 is the window on screen.
            Application.Run(COGOEDIT)
        End If
    End Sub
    '
    ' these routines let us use the FERMAT notations from the original cogowin program
    '
    '     FORMAT X WITH FMT, RIGHT JUSTIFIED TO THE LENGTH OF FMT
    Function fermat(ByRef X As Double, ByRef fmt As String) As String
        Dim strf As String
        Dim nbytes As Integer
        strf = Format(X, fmt)
        nbytes = Len(fmt)
        fermat = Right(Space(nbytes) & strf, nbytes)
    End Function
    '
    '     RETURN THE FILE NAME PORTION OF A FULL PATH
    Function FILESPEC(ByRef filename As String) As String
        Dim i As Integer = Len(filename)
        If InStr(filename, "\") = 0 Then
            FILESPEC = filename
        Else
            Do While i > 0 And Mid(filename, i, 1) <> "\"
                i = i - 1
            Loop
            i = i + 1
            If i > Len(filename) Then
                FILESPEC = ""
            Else
                FILESPEC = Mid(filename, i)
            End If
        End If
    End Function
    '
    '     REPLACE THE SUFFIX OF A FILE NAME, OR ADD ONE IF THERE IS NONE
    Function Fixfilename(ByRef filename As String, ByRef suffix As String) As String
        ' Cuts at the first dot of the file's own name, so "job.v2.in" with "out" becomes "job.out".
        Dim i As Integer = InStr(Math.Max(InStrRev(filename, "\"), InStrRev(filename, "/")) + 1, filename, ".")
        If i = 0 Then
            Fixfilename = filename & "." & suffix
        Else
            Fixfilename = Left(filename, i) & suffix
        End If
    End Function
    '
    '     LEFT JUSTIFY AND RIGHT TRUNCATE ARGUMENT TO LENGTH "NBYTES"
    Function ljust(ByRef item As String, ByRef nbytes As Integer) As String
        '
        '       DELETE SPACES FROM LEFT
        item = LTrim(item)
        If item = "" Then item = "0        "
        ljust = Left(item & "                    ", nbytes - 1) & " "
    End Function
    '
    '   this routine returns the specified word from INREC
    'wordnum is the number of the Word assuming wordnum >= 1.
    ' SPACES ARE USED AS DELIMITERS.
    '
    Function word(ByRef INREC As String, ByRef wordnum As Integer) As String
        'output result defaults to a null string
        word = ""
        Dim i, icol As Integer
        'nochars is the overall number of characters in the string
        Dim nochars As Integer = Len(INREC)

        'starting location
        icol = 1
        'loop until desired number of words found (or the end of line reached)
        i = 0
        While i < wordnum
            'assumed that no word found
            word = ""
            'increment the word counter
            i = i + 1
            Dim test As String = Mid(INREC, icol, 1)
            'loop to find beginning of present word
            Dim jtest As Integer = 0
            While jtest = 0 And icol <= nochars
                test = Mid(INREC, icol, 1)
                If test = " " Then
                    icol = icol + 1
                    Continue While
                End If
                jtest = 1
            End While
            'if end of line, go home
            If icol > nochars Then Exit Function

            Dim j As Integer = 0
            'loop to find end of present word
            While j = 0 And icol <= nochars
                test = Mid(INREC, icol, 1)
                If test = " " Then
                    j = 1
                    Continue While
                End If
                word = word & test
                icol = icol + 1
            End While
        End While 'loop on i
    End Function
    '***********************************************************************
    ' THE FUNCTION TAKES OUT THE NUMBER PORTION OF INREC STARTING AT Icol(th) SPACE
    ' BEFORE THE DECIMAL POINT  AND STOPS AT THE Icol(th) SPACE AFTER THE DECIMAL
    ' POINT.
    ' INPUT CHARACTER STRING  'INREC'
    '       COLUMN NUMBER     'Icol' --- Icol is the number of blank characters
    ' OUTPUT DOUBLE PRECISION 'GETNUM' --- The function name itself is the value
    '     + string SIGN NOT RECOGNIZED,  - string SIGN IS RECOGNIZED.
    '****************************************************************
    Function GETNUM(ByRef ICOL As Integer, ByRef INREC As String) As Double
        Dim CH As String
        Dim STR2 As String = ""
        Dim NOCHARS As Integer
        Dim j As Integer

        ' get number of characters in word
        NOCHARS = Len(INREC)

        ' loop to find beginning of number
        j = 0
        While ICOL <= NOCHARS And j = 0
            CH = Mid(INREC, ICOL, 1)
            If CH = " " Or CH = "," Or CH = "*" Or CH = "|" Then
                ICOL = ICOL + 1
                Continue While
            End If
            j = 1
        End While

        ' loop to find end of number
        While ICOL <= NOCHARS And j = 1
            CH = Mid(INREC, ICOL, 1)
            If CH = " " Or CH = "*" Or CH = "|" Then
                j = 0
                Continue While
            End If
            If CH = "+" Then
                ICOL = ICOL + 1
                Continue While
            End If
            STR2 = STR2 & CH
            ICOL = ICOL + 1
        End While
        GETNUM = Val(STR2)
    End Function
    '
    '     THIS ROUTINE DIVIDES X BY Y AND RETURNS THE REMAINDER
    '
    Function oldDMOD(ByRef X As Double, ByRef Y As Double) As Double

        oldDMOD = X
        If X > 0.0 Then
            Do While oldDMOD >= Y
                oldDMOD = oldDMOD - Y
            Loop
        End If
        If X < 0.0 Then
            Do While (oldDMOD < 0.0)
                oldDMOD = oldDMOD + Y
            Loop
        End If
    End Function

End Module
'
