''' <summary>
''' Holds constants and settings shared by the whole program. Every field in both classes is Shared,
''' so each one exists once and any code that names it reads or writes the same value, with nothing
''' passed as arguments. A value stays until some other code overwrites it, so callers depend on the
''' order in which fields are set and then read.
''' </summary>
Module cogocomm
    Public Const IWHEN As Integer = 20111011
    Public Const MDAT As Integer = 30
    Public Const MAXPTS As Integer = 10000
    Public Const MAXPTS_PARCEL As Integer = 500 ' for parcel only
    Public Const IWK1 As Integer = -1
    Public Const IWK2 As Integer = -2
    Public Const IWK3 As Integer = -3
    Public Const NOINIT As Integer = -999
    Public Const UNINIT As Double = -99999999999999.0


    Public Class comm
        ''' <summary>
        ''' A VB bound of 31 gives 32 elements with indices 0 to 31, the same length as lim below.
        ''' </summary>
        Public Shared data(31) As Double
        Public Shared datapath As String
        Public Shared savefilename As String
        Public Shared lim(31) As Integer
        Public Shared mout As Integer
        Public Shared mrdr As Integer
        Public Shared file3 As Integer
        Public Shared file4 As Integer
        Public Shared file7 As Integer
        Public Shared file8 As Integer
        Public Shared file9 As Integer
        Public Shared numdecimals As Integer
        Public Shared area As Double
        Public Shared tarea As Double  ' trial area
        Public Shared idito As Integer
        Public Shared idump As Integer
        Public Shared ierrsw As Integer
        Public Shared ndata As Integer
        Public Shared iditox As Integer
        Public Shared delimiterflag As Integer
        Public Shared micro As Integer
        Public Shared metric As Integer
        Public Shared e2m As Integer
        Public Shared south As Integer
        Public Shared inrec As String
        Public Shared nwarn As Integer
        Public Shared ifirstvmio As Integer
        Public Shared ifirstautop2 As Integer
        ''' <summary>
        ''' Each has five slots, indices 0 to 4.
        ''' </summary>
        Public Shared xwk(4) As Double
        Public Shared ywk(4) As Double
        ''' <summary>
        ''' A bound of 501 allows indices 0 through 501, which is two more slots than MAXPTS_PARCEL.
        ''' </summary>
        Public Shared ipt(501) As Integer
        Public Shared plotno As Integer
        Public Shared iplot As Integer
        Public Shared autoplotflag As Integer
    End Class
    ''' <summary>
    ''' HFPI is PI / 2 and TWOPI is 2 * PI, and RAD2DEG times DEG2RAD is 1, so HFPI * RAD2DEG gives
    ''' 90.
    ''' </summary>
    Public Const PI As Double = 3.141592653589793
    Public Const HFPI As Double = 1.5707963267948966
    Public Const TWOPI As Double = 6.283185307179586
    Public Const RAD2DEG As Double = 57.29577951308232
    Public Const DEG2RAD As Double = 0.017453292519943295

    ''' <summary>
    ''' Like comm, every field here is Shared, so one copy serves every caller.
    ''' </summary>
    Public Class comc
        Public Shared aa As Double
        Public Shared apc As Double
        Public Shared apt As Double
        Public Shared ba As Double

        Public Shared r As Double

        Public Shared xsign As Double

        Public Shared sb As Double

        Public Shared stapc As Double
        Public Shared spt As Double

        Public Shared nb As Integer


        Public Shared nc As Integer

        Public Shared ncurv As Integer

        Public Shared npc As Integer
        Public Shared npt As Integer
        Public Shared npi As Integer
    End Class

End Module
