' Exposes cut-off and execution or value date calculations to COM clients through a class whose
' members only adapt arguments and forward them to inherited Imp... methods. Identifiers arrive as
' Object and are converted with CInt or CStr. Date arguments may arrive either as a Date or as a
' string; they are normalised to Date and written back to the caller's reference after the
' calculation. The write-only properties store connection, identity and timeout settings in
' inherited fields, which this class itself never reads.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Convert
Imports System.Runtime.InteropServices
Imports System.Transactions
Imports Sage.Fcs.Client

'************************************************************************************
'*'Classe public exposée aux clients
'************************************************************************************

<ProgId("ZALDALIN.CutOffTime"),
ClassInterface(ClassInterfaceType.None),
Guid("3CA763CF-9A5B-459C-B3ED-206CFC27F0FA")>
Public Class CutOffTime
    Inherits ImplCutOffTime
    Implements _CutOffTime

    ''' <summary>
    ''' The ByRef Object parameter lets a COM caller pass a variant. CInt accepts a number or a
    ''' numeric string, so 12 or "12" both give 12, while a non-numeric value throws before the base
    ''' call.
    ''' </summary>
    Public Function CalculDateExecutionBatch(ByRef p_IDBATCH As Object) As Boolean Implements _CutOffTime.CalculDateExecutionBatch
        Return ImpCalculDateExecutionBatch(CInt(p_IDBATCH))
    End Function
    Public Function CalculDateExecutionVir(ByRef p_IDVIR As Object) As Boolean Implements _CutOffTime.CalculDateExecutionVir
        Return ImpCalculDateExecutionVir(CInt(p_IDVIR))
    End Function
    Public Function CalculCutOffTimeFull(ByRef p_VIR_TYPE As Object, ByRef p_IDCAT As Object, ByRef p_OP_DATE As Object, ByRef p_BANK As Object, ByRef p_BANK_CAL As Object, ByRef p_DEVISE As Object, ByRef p_DEVISE_CAL As Object) As Boolean Implements _CutOffTime.CalculCutOffTimeFull
        Dim l_OP_DATE As Date
        ' A Date argument is kept as it is; anything else is turned into a string and parsed by
        ' CStrToDate with the thread locale and '/' as separator. l_OP_DATE serves only for its
        ' type, which is Date even while unassigned. A Nothing argument fails at GetType.
        l_OP_DATE = If(p_OP_DATE.GetType() Is l_OP_DATE.GetType(), CDate(p_OP_DATE), MyBase.CStrToDate(CStr(p_OP_DATE), GetThreadLocale(), "/"c))
        CalculCutOffTimeFull = ImpCalculCutOffTimeFull(CInt(p_VIR_TYPE), CInt(p_IDCAT), l_OP_DATE, CStr(p_BANK), CStr(p_BANK_CAL), CStr(p_DEVISE), CStr(p_DEVISE_CAL))
        ' Replaces the caller's variant with the parsed Date, so a caller that passed a string
        ' reads back a Date once the call returns.
        p_OP_DATE = l_OP_DATE
    End Function
    Public Function CalculCutOffTime(ByRef p_VIR_TYPE As Object, ByRef p_IDCAT As Object, ByRef p_OP_DATE As Object, ByRef p_BANK As Object, ByRef p_DEVISE As Object) As Boolean Implements _CutOffTime.CalculCutOffTime
        Dim l_OP_DATE As Date
        ' Same Date-or-string handling as CalculCutOffTimeFull, without the two calendar
        ' arguments.
        l_OP_DATE = If(p_OP_DATE.GetType() Is l_OP_DATE.GetType(), CDate(p_OP_DATE), MyBase.CStrToDate(CStr(p_OP_DATE), GetThreadLocale(), "/"c))
        CalculCutOffTime = ImpCalculCutOffTime(CInt(p_VIR_TYPE), CInt(p_IDCAT), l_OP_DATE, CStr(p_BANK), CStr(p_DEVISE))
        p_OP_DATE = l_OP_DATE
    End Function
    ''' <summary>
    ''' The where-clause text reaches the base method as received, with only a CStr conversion.
    ''' </summary>
    Public Function CalculDateExecutionVirByWhere(ByRef p_SQLWHERE As Object) As Boolean Implements _CutOffTime.CalculDateExecutionVirByWhere
        Return ImpCalculDateExecutionVirByWhere(CStr(p_SQLWHERE))
    End Function
    Public Function CalculDateExecutionVirTmpByWhere(ByRef p_SQLWHERE As Object) As Boolean Implements _CutOffTime.CalculDateExecutionVirTmpByWhere
        Return ImpCalculDateExecutionVirTmpByWhere(CStr(p_SQLWHERE))
    End Function
    Public Function CalculDateValeur(ByRef p_VAL_DATE As Object, ByRef p_IDCAT As Object, ByRef p_BANK As Object) As Boolean Implements _CutOffTime.CalculDateValeur
        Dim l_VAL_DATE As Date
        ' Applies the same conversion and write-back to the value date, so p_VAL_DATE comes back
        ' as a Date.
        l_VAL_DATE = If(p_VAL_DATE.GetType() Is l_VAL_DATE.GetType(), CDate(p_VAL_DATE), MyBase.CStrToDate(CStr(p_VAL_DATE), GetThreadLocale(), "/"c))
        CalculDateValeur = ImpCalculDateValeur(l_VAL_DATE, CInt(p_IDCAT), CStr(p_BANK))
        p_VAL_DATE = l_VAL_DATE
    End Function
    Public Function CalculDateValeurVir(ByRef p_IDVIR As Object) As Boolean Implements _CutOffTime.CalculDateValeurVir
        Return ImpCalculDateValeurVir(CInt(p_IDVIR))
    End Function

    ' messagerie
    Public WriteOnly Property EntityName As String Implements _CutOffTime.EntityName
        Set(ByVal Value As String)
            ' Each setter only stores the value into an inherited field; nothing in this class
            ' reads it back, since the properties are write-only.
            Entity_Name = Value
        End Set
    End Property

    ' Security
    Public WriteOnly Property UserName As String Implements _CutOffTime.UserName
        Set(ByVal Value As String)
            User_Name = Value
        End Set
    End Property
    Public WriteOnly Property FullUserName As String Implements _CutOffTime.FullUserName
        Set(ByVal Value As String)
            FullUser_Name = Value
        End Set
    End Property
    Public WriteOnly Property DsnFi As String Implements _CutOffTime.DsnFi
        Set(ByVal Value As String)
            Dsn_Fi = Value
        End Set
    End Property
    Public WriteOnly Property DsnFiType As Short Implements _CutOffTime.DsnFiType
        Set(ByVal Value As Short)
            Dsn_FiType = Value
        End Set
    End Property
    ' --- Timeout
    Public WriteOnly Property DbTO As Integer Implements _CutOffTime.DbTO
        Set(ByVal Value As Integer)
            ' The timeout is stored as given, with no range check here, so zero or negative values
            ' reach the inherited field unchanged.
            Db_To = Value
        End Set
    End Property
    Public WriteOnly Property DbSessionInstructions As String Implements _CutOffTime.DbSessionInstructions
        Set(ByVal Value As String)
            DbSession_Instructions = Value
        End Set
    End Property
End Class
