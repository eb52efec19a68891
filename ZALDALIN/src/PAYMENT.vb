' Acts as the root object that a COM client configures with entity, user, database and privilege
' settings and then uses to reach each payment work area. Each accessor creates its area object on
' the first call, copies in the subset of settings that area takes, caches the object in a field
' and returns the same instance on every later call. Settings are read only at that first call, so
' all properties must be set before any accessor runs; later changes stay on this object and reach
' only areas not yet created. The AP and RP areas are PAYMENT subclasses themselves and pass the
' copied settings on to their own sub-objects the same way.
Imports System.Runtime.InteropServices
''' <summary>
''' Exposed to COM with a fixed GUID and ProgID and no generated class interface, so clients reach
''' it through _PAYMENT; the accessors are declared without a return type and hand back Object.
''' </summary>
<Guid("75137839-B974-4FE2-8963-81CF6FFE2BA0"), _
ClassInterface(ClassInterfaceType.None), ProgId("ZALDALIN.PAYMENT")> _
Public Class PAYMENT
    Implements _PAYMENT
    'Class Interface : Begin
    '///////////////////////
    'Membres _PAY: Begin
    '///////////////////////
    Protected m_objImp As IMP = Nothing
    ''' <summary>
    ''' Kept Private, unlike the other caches, so the AP and RP subclasses cannot reach this field
    ''' or m_objRp directly.
    ''' </summary>
    Private m_objAp As AP = Nothing
    ''' <summary>
    ''' Each cache field stays Nothing until its accessor first runs, and nothing in this class
    ''' clears it again, so one PAYMENT hands out at most one object per area.
    ''' </summary>
    Protected m_objBatch As BATCH = Nothing
    Protected m_objConstitute As CONSTITUTE = Nothing
    Protected m_objChange As CHANGE = Nothing
    Private m_objRp As RP = Nothing
    Protected m_objExp As EXP = Nothing
    Protected m_objProcedure As PROCEDURE = Nothing
    Protected m_objOrderpay As ORDERPAY = Nothing
    Protected m_objCutofftime As CutOffTime = Nothing
    Protected m_objHst As HISTORY = Nothing
    Protected m_objBenef As BENEFICIARY = Nothing
    Protected m_objMandat As MANDATS = Nothing
    Protected m_objRecurrence As RECURRENCE = Nothing
    Protected m_objRules As RULES = Nothing
    Protected m_objRtrn As RTRANSACTIONS = Nothing
    Protected m_objParameters As PARAM = Nothing
    Protected m_objPayRpt As PAYRPT = Nothing
    '///////////////////////
    'Membres _PAY: End
    '///////////////////////
    'Proprietes _PAY: Begin
    '#######################
    Private m_strEntityName As String = Nothing
    ''' <summary>
    ''' Settings behind the public properties below; they are only stored and passed on, never
    ''' checked, so an unset string stays Nothing and an unset number stays 0.
    ''' </summary>
    Private m_strUserName As String = Nothing
    Private m_strFunctionName As String = Nothing
    Private m_strDsnFi As String = Nothing
    Private m_iDsnFiType As Short
    Private m_iCPType As Short
    Private m_strFullUserName As String = Nothing
    Private m_strFullEntityName As String = Nothing
    Private m_strServiceName As String = Nothing
    ''' <summary>
    ''' Both flags are passed on as-is; this class never reads either one itself.
    ''' </summary>
    Private m_blnAdministratingPrivilege As Boolean
    Private m_blnValidatingPrivilege As Boolean
    ''' <summary>
    ''' Read only by IMPORTATION, which builds the import field config path from it.
    ''' </summary>
    Private m_strInstallPath As String = Nothing
    Private m_strDsn As String = Nothing
    Private m_strCPName As String = Nothing
    Private m_iDbTO As Integer
    Private m_strDbSessionInstructions As String = Nothing
    '#######################
    'Proprietes _PAY: End
    Private m_iEntityType As Short


    'Methodes _PAY: Begin
    '///////////////////////
    Public Function EXPORTATION() Implements _PAYMENT.EXPORTATION
        ' The export object takes more settings than any other area here, including FunctionName
        ' and EntityType.
        If m_objExp Is Nothing Then
            m_objExp = New EXP
            m_objExp.EntityName = EntityName
            m_objExp.UserName = UserName
            m_objExp.FunctionName = FunctionName
            m_objExp.ServiceName = ServiceName
            m_objExp.Dsn = Dsn
            m_objExp.DsnFi = DsnFi
            m_objExp.DsnFiType = DsnFiType
            m_objExp.FullUserName = FullUserName
            m_objExp.DbTO = DbTO
            m_objExp.CPType = CPType
            m_objExp.CPName = CPName
            m_objExp.DbSessionInstructions = DbSessionInstructions
            m_objExp.EntityType = EntityType
        End If
        EXPORTATION = m_objExp
    End Function

    ''' <summary>
    ''' Besides the shared connection settings, the change object takes Dsn and is one of two areas
    ''' given AdministratingPrivilege.
    ''' </summary>
    Public Function CHANGE() Implements _PAYMENT.CHANGE
        If m_objChange Is Nothing Then
            m_objChange = New CHANGE
            m_objChange.EntityName = EntityName
            m_objChange.UserName = UserName
            m_objChange.FullUserName = FullUserName
            m_objChange.ServiceName = ServiceName
            m_objChange.DsnFi = DsnFi
            m_objChange.DsnFiType = DsnFiType
            m_objChange.AdministratingPrivilege = AdministratingPrivilege
            m_objChange.DbTO = DbTO
            m_objChange.Dsn = Dsn
            m_objChange.DbSessionInstructions = DbSessionInstructions
        End If
        CHANGE = m_objChange
    End Function

    ''' <summary>
    ''' The area reached through CRM is a CONSTITUTE object cached in m_objConstitute.
    ''' </summary>
    Public Function CRM() Implements _PAYMENT.CRM
        If m_objConstitute Is Nothing Then
            m_objConstitute = New CONSTITUTE
            m_objConstitute.EntityName = EntityName
            m_objConstitute.UserName = UserName
            m_objConstitute.FullUserName = FullUserName
            m_objConstitute.ServiceName = ServiceName
            m_objConstitute.DsnFi = DsnFi
            m_objConstitute.DsnFiType = DsnFiType
            m_objConstitute.DbTO = DbTO
            m_objConstitute.DbSessionInstructions = DbSessionInstructions
            m_objConstitute.Dsn = Dsn
        End If
        CRM = m_objConstitute
    End Function

    ''' <summary>
    ''' The AP object is a PAYMENT subclass, so the values set here become its own properties and
    ''' are passed again to the purge, task, series and run objects it creates.
    ''' </summary>
    Public Function AP() Implements _PAYMENT.AP
        If m_objAp Is Nothing Then
            m_objAp = New AP
            m_objAp.EntityName = EntityName
            m_objAp.UserName = UserName
            m_objAp.DsnFi = DsnFi
            m_objAp.DsnFiType = DsnFiType
            m_objAp.FullUserName = FullUserName
            m_objAp.DbTO = DbTO
            m_objAp.CPType = CPType
            m_objAp.CPName = CPName
            m_objAp.Dsn = Dsn
            m_objAp.DbSessionInstructions = DbSessionInstructions
        End If
        AP = m_objAp
    End Function

    ''' <summary>
    ''' RP gets no Dsn, CPType or CPName here, so its inherited copies of those stay at their
    ''' defaults.
    ''' </summary>
    Public Function RP() Implements _PAYMENT.RP
        If m_objRp Is Nothing Then
            m_objRp = New RP
            m_objRp.EntityName = EntityName
            m_objRp.UserName = UserName
            m_objRp.FullUserName = FullUserName
            m_objRp.DsnFi = DsnFi
            m_objRp.DsnFiType = DsnFiType
            m_objRp.DbTO = DbTO
            m_objRp.DbSessionInstructions = DbSessionInstructions
        End If
        RP = m_objRp
    End Function


    Public Function IMPORTATION() Implements _PAYMENT.IMPORTATION
        If m_objImp Is Nothing Then
            m_objImp = New IMP
            m_objImp.EntityName = EntityName
            m_objImp.UserName = UserName
            m_objImp.FullUserName = FullUserName
            m_objImp.ServiceName = ServiceName
            m_objImp.DsnFi = DsnFi
            m_objImp.DsnFiType = DsnFiType
            m_objImp.Dsn = Dsn
            ' Appends the fixed file name to InstallPath, e.g. InstallPath "D:\Pay" gives
            ' "D:\Pay\impfield.xml"; a path that already ends in a backslash yields a doubled one.
            m_objImp.ImpConfigFile = InstallPath + "\impfield.xml"
            m_objImp.DbTO = DbTO
            m_objImp.CPType = CPType
            m_objImp.CPName = CPName
            m_objImp.DbSessionInstructions = DbSessionInstructions
            m_objImp.DsnFiType = DsnFiType
        End If
        IMPORTATION = m_objImp
    End Function
    ''' <summary>
    ''' BATCH receives only the connection settings and the entity name, not the user identity.
    ''' </summary>
    Public Function BATCH() Implements _PAYMENT.BATCH
        If m_objBatch Is Nothing Then
            m_objBatch = New BATCH
            m_objBatch.DsnFi = DsnFi
            m_objBatch.DsnFiType = DsnFiType
            m_objBatch.DbTO = DbTO
            m_objBatch.EntityName = EntityName
            m_objBatch.DbSessionInstructions = DbSessionInstructions
        End If
        BATCH = m_objBatch
    End Function
    ''' <summary>
    ''' Gets AdministratingPrivilege like CHANGE does, but no Dsn.
    ''' </summary>
    Public Function PROCEDURE() Implements _PAYMENT.PROCEDURE
        If m_objProcedure Is Nothing Then
            m_objProcedure = New PROCEDURE
            m_objProcedure.EntityName = EntityName
            m_objProcedure.UserName = UserName
            m_objProcedure.FullUserName = FullUserName
            m_objProcedure.ServiceName = ServiceName
            m_objProcedure.DsnFi = DsnFi
            m_objProcedure.DsnFiType = DsnFiType
            m_objProcedure.DbTO = DbTO
            m_objProcedure.AdministratingPrivilege = AdministratingPrivilege
            m_objProcedure.DbSessionInstructions = DbSessionInstructions
        End If
        PROCEDURE = m_objProcedure
    End Function
    ''' <summary>
    ''' Apart from EXPORTATION, this is the only area given FunctionName.
    ''' </summary>
    Public Function ORDERPAY() Implements _PAYMENT.ORDERPAY
        If m_objOrderpay Is Nothing Then
            m_objOrderpay = New ORDERPAY
            m_objOrderpay.EntityName = EntityName
            m_objOrderpay.UserName = UserName
            m_objOrderpay.FullUserName = FullUserName
            m_objOrderpay.ServiceName = ServiceName
            m_objOrderpay.FunctionName = FunctionName
            m_objOrderpay.DsnFi = DsnFi
            m_objOrderpay.DsnFiType = DsnFiType
            m_objOrderpay.CPType = CPType
            m_objOrderpay.CPName = CPName
            m_objOrderpay.DbTO = DbTO
            m_objOrderpay.DbSessionInstructions = DbSessionInstructions
        End If
        ORDERPAY = m_objOrderpay
    End Function
    ''' <summary>
    ''' CUTOFFTIME hands out a CutOffTime object carrying the user, entity and connection settings.
    ''' </summary>
    Public Function CUTOFFTIME() Implements _PAYMENT.CUTOFFTIME
        If m_objCutofftime Is Nothing Then
            m_objCutofftime = New CutOffTime
            m_objCutofftime.EntityName = EntityName
            m_objCutofftime.UserName = UserName
            m_objCutofftime.FullUserName = FullUserName
            m_objCutofftime.DsnFi = DsnFi
            m_objCutofftime.DsnFiType = DsnFiType
            m_objCutofftime.DbTO = DbTO
            m_objCutofftime.DbSessionInstructions = DbSessionInstructions
        End If
        CUTOFFTIME = m_objCutofftime
    End Function

    ''' <summary>
    ''' HST builds a HISTORY object; it gets CPType but not CPName.
    ''' </summary>
    Public Function HST() Implements _PAYMENT.HST
        If m_objHst Is Nothing Then
            m_objHst = New HISTORY
            m_objHst.EntityName = EntityName
            m_objHst.UserName = UserName
            m_objHst.FullUserName = FullUserName
            m_objHst.DsnFi = DsnFi
            m_objHst.DsnFiType = DsnFiType
            m_objHst.DbTO = DbTO
            m_objHst.CPType = CPType
            m_objHst.DbSessionInstructions = DbSessionInstructions
        End If
        HST = m_objHst
    End Function

    ''' <summary>
    ''' REPORT is backed by a PAYRPT object cached in m_objPayRpt.
    ''' </summary>
    Public Function REPORT() Implements _PAYMENT.REPORT
        If m_objPayRpt Is Nothing Then
            m_objPayRpt = New PAYRPT
            m_objPayRpt.EntityName = EntityName
            m_objPayRpt.UserName = UserName
            m_objPayRpt.FullUserName = FullUserName
            m_objPayRpt.DsnFi = DsnFi
            m_objPayRpt.DsnFiType = DsnFiType
            m_objPayRpt.DbTO = DbTO
            m_objPayRpt.CPType = CPType
            m_objPayRpt.DbSessionInstructions = DbSessionInstructions
        End If
        REPORT = m_objPayRpt
    End Function
    Public Function THIRDPARTY() Implements _PAYMENT.THIRDPARTY
        ' THIRDPARTY returns a BENEFICIARY.
        If m_objBenef Is Nothing Then
            m_objBenef = New BENEFICIARY
            m_objBenef.EntityName = EntityName
            m_objBenef.UserName = UserName
            m_objBenef.FullUserName = FullUserName
            m_objBenef.DsnFi = DsnFi
            m_objBenef.DsnFiType = DsnFiType
            m_objBenef.DbTO = DbTO
            m_objBenef.DbSessionInstructions = DbSessionInstructions
        End If

        ' Each call returns the same instance, so state one caller sets on it is seen by the next.
        THIRDPARTY = m_objBenef
    End Function
    ''' <summary>
    ''' MANDAT is the only area given ValidatingPrivilege, and it also takes FullEntityName.
    ''' </summary>
    Public Function MANDAT() Implements _PAYMENT.MANDAT
        If m_objMandat Is Nothing Then
            m_objMandat = New MANDATS
            m_objMandat.EntityName = EntityName
            m_objMandat.FullEntityName = FullEntityName
            m_objMandat.UserName = UserName
            m_objMandat.FullUserName = FullUserName
            m_objMandat.DsnFi = DsnFi
            m_objMandat.DsnFiType = DsnFiType
            m_objMandat.DbTO = DbTO
            m_objMandat.ValidatingPrivilege = ValidatingPrivilege
            m_objMandat.DbSessionInstructions = DbSessionInstructions
        End If
        MANDAT = m_objMandat
    End Function

    Public Function RECURRENCE() Implements _PAYMENT.RECURRENCE
        If m_objRecurrence Is Nothing Then
            m_objRecurrence = New RECURRENCE
            m_objRecurrence.EntityName = EntityName
            m_objRecurrence.FullEntityName = FullEntityName
            m_objRecurrence.UserName = UserName
            m_objRecurrence.FullUserName = FullUserName
            m_objRecurrence.DsnFi = DsnFi
            m_objRecurrence.DbTO = DbTO
            m_objRecurrence.DsnFiType = DsnFiType
        End If
        RECURRENCE = m_objRecurrence
    End Function

    ''' <summary>
    ''' RULES gets the connection and identity settings without FullUserName.
    ''' </summary>
    Public Function RULES() Implements _PAYMENT.RULES
        If m_objRules Is Nothing Then
            m_objRules = New RULES
            m_objRules.EntityName = EntityName
            m_objRules.UserName = UserName
            m_objRules.DsnFi = DsnFi
            m_objRules.DbTO = DbTO
            m_objRules.DsnFiType = DsnFiType
            m_objRules.DbSessionInstructions = DbSessionInstructions
        End If
        RULES = m_objRules
    End Function

    ''' <summary>
    ''' RTRN builds an RTRANSACTIONS object and, unlike RULES, also passes Dsn and ServiceName.
    ''' </summary>
    Public Function RTRN() Implements _PAYMENT.RTRN
        If m_objRtrn Is Nothing Then
            m_objRtrn = New RTRANSACTIONS
            m_objRtrn.EntityName = EntityName
            m_objRtrn.UserName = UserName
            m_objRtrn.FullUserName = FullUserName
            m_objRtrn.DsnFi = DsnFi
            m_objRtrn.DbTO = DbTO
            m_objRtrn.DsnFiType = DsnFiType
            m_objRtrn.DbSessionInstructions = DbSessionInstructions
            m_objRtrn.Dsn = Dsn
            m_objRtrn.ServiceName = ServiceName
        End If
        RTRN = m_objRtrn
    End Function

    ''' <summary>
    ''' PARAMETERS builds a PARAM object; along with EXPORTATION it is one of two areas given
    ''' EntityType.
    ''' </summary>
    Public Function PARAMETERS() Implements _PAYMENT.PARAMETERS
        If m_objParameters Is Nothing Then
            m_objParameters = New PARAM
            m_objParameters.EntityName = EntityName
            m_objParameters.FullEntityName = FullEntityName
            m_objParameters.UserName = UserName
            m_objParameters.DsnFi = DsnFi
            m_objParameters.DsnFiType = DsnFiType
            m_objParameters.DbTO = DbTO
            m_objParameters.EntityType = EntityType
            m_objParameters.DbSessionInstructions = DbSessionInstructions
        End If
        PARAMETERS = m_objParameters
    End Function
    '///////////////////////
    'Methodes _PAY: End


    'Proprietes _PAY: Begin
    '#######################
    Public Property EntityName() As String Implements _PAYMENT.EntityName
        Get
            EntityName = m_strEntityName
        End Get
        Set(ByVal Value As String)
            ' Only stores the value: e.g. if EntityName is "A" when CHANGE() first runs and is
            ' then set to "B", CHANGE() keeps returning the object holding "A".
            m_strEntityName = Value
        End Set
    End Property
    '
    Public Property UserName() As String Implements _PAYMENT.UserName
        Get
            UserName = m_strUserName
        End Get
        Set(ByVal Value As String)
            ' Copied into every area except BATCH.
            m_strUserName = Value
        End Set
    End Property
    '
    Public Property FunctionName() As String Implements _PAYMENT.FunctionName
        Get
            FunctionName = m_strFunctionName
        End Get
        Set(ByVal Value As String)
            m_strFunctionName = Value
        End Set
    End Property
    Public Property DsnFi() As String Implements _PAYMENT.DsnFi
        Get
            DsnFi = m_strDsnFi
        End Get
        Set(ByVal Value As String)
            ' DsnFi, together with DsnFiType, DbTO and EntityName, is copied into every area this
            ' class creates.
            m_strDsnFi = Value
        End Set
    End Property
    Public Property DsnFiType() As Short Implements _PAYMENT.DsnFiType
        Get
            DsnFiType = m_iDsnFiType
        End Get
        Set(ByVal Value As Short)
            m_iDsnFiType = Value
        End Set
    End Property
    Public Property FullUserName() As String Implements _PAYMENT.FullUserName

        Get
            FullUserName = m_strFullUserName
        End Get
        Set(ByVal Value As String)
            ' Copied into every area except BATCH, RULES and PARAMETERS.
            m_strFullUserName = Value
        End Set
    End Property

    Public Property FullEntityName() As String Implements _PAYMENT.FullEntityName
        Get
            FullEntityName = m_strFullEntityName
        End Get
        Set(ByVal Value As String)
            ' Reaches only MANDAT, RECURRENCE and PARAMETERS.
            m_strFullEntityName = Value
        End Set
    End Property
    Public Property ServiceName() As String Implements _PAYMENT.ServiceName
        Get
            ServiceName = m_strServiceName
        End Get
        Set(ByVal Value As String)
            ' Reaches only EXPORTATION, CHANGE, CRM, IMPORTATION, PROCEDURE, ORDERPAY and RTRN.
            m_strServiceName = Value
        End Set
    End Property
    Public Property AdministratingPrivilege() As Boolean Implements _PAYMENT.AdministratingPrivilege
        Get
            AdministratingPrivilege = m_blnAdministratingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            ' Read only when CHANGE or PROCEDURE creates its area.
            m_blnAdministratingPrivilege = Value
        End Set
    End Property
    Public Property ValidatingPrivilege() As Boolean Implements _PAYMENT.ValidatingPrivilege
        Get
            ValidatingPrivilege = m_blnValidatingPrivilege
        End Get
        Set(ByVal Value As Boolean)
            ' Read only when MANDAT creates its area.
            m_blnValidatingPrivilege = Value
        End Set
    End Property

    Public Property InstallPath() As String Implements _PAYMENT.InstallPath
        Get
            InstallPath = m_strInstallPath
        End Get
        Set(ByVal Value As String)
            ' Set this before the first IMPORTATION call; the import object keeps the path built
            ' from whatever value is present then.
            m_strInstallPath = Value
        End Set
    End Property
    '
    Public Property Dsn() As String Implements _PAYMENT.Dsn
        Get
            Dsn = m_strDsn
        End Get
        Set(ByVal Value As String)
            ' Reaches only EXPORTATION, CHANGE, CRM, AP, IMPORTATION and RTRN; AP passes it on to
            ' its run object.
            m_strDsn = Value
        End Set
    End Property
    Public Property DbTO() As Integer Implements _PAYMENT.DbTO
        Get
            DbTO = m_iDbTO
        End Get
        Set(ByVal Value As Integer)
            m_iDbTO = Value
        End Set
    End Property
    Public Property CPType() As Short Implements _PAYMENT.CPType
        Get
            CPType = m_iCPType
        End Get
        Set(ByVal Value As Short)
            ' Both CP values reach EXPORTATION, AP, IMPORTATION and ORDERPAY; HST and REPORT take
            ' CPType alone.
            m_iCPType = Value
        End Set
    End Property
    '
    Public Property CPName() As String Implements _PAYMENT.CPName
        Get
            CPName = m_strCPName
        End Get
        Set(ByVal Value As String)
            m_strCPName = Value
        End Set
    End Property
    Public Property DbSessionInstructions() As String Implements _PAYMENT.DbSessionInstructions
        Get
            DbSessionInstructions = m_strDbSessionInstructions
        End Get
        Set(ByVal Value As String)
            ' Reaches every area except RECURRENCE.
            m_strDbSessionInstructions = Value
        End Set
    End Property
    Public Property EntityType() As Short Implements _PAYMENT.EntityType
        Get
            EntityType = m_iEntityType
        End Get
        Set(ByVal value As Short)
            m_iEntityType = value
        End Set
    End Property
    '#######################
    'Proprietes _PAY: End

    'Class Interface : End
End Class
