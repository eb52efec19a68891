' Loads one payment assignment rule from the RP_SCHEMA_REGLE_AFF table into public fields.
' LoadFromDatabase records the virement and rule types, queries the row that matches an assignment
' id and a rule id, and then fills only the fields that the rule type uses. Fields the rule type
' does not use keep their previous values. The rule type held in m_RegleType drives every branch,
' so it must match the stored row. RaiseComException turns a message into an ApplicationException.
Imports System.Web
Imports System.EventArgs
Imports System.Web.UI
Public Class MyRPRegleAffectation

    ''' <summary>
    ''' Both type fields are set from the caller's arguments on every LoadFromDatabase call, even
    ''' when the query fails or finds no row.
    ''' </summary>
    Public m_VirType As Integer
    Public m_RegleType As Integer
    Public m_Payeur As String
    Public m_BanqueAff As String
    Public m_CpteAff As String
    Public m_IDCat As Integer
    Public m_ISODevise As String
    ''' <summary>
    ''' Holds "=", "&gt;&lt;" (between m_ComF1 and m_ComF2), "&gt;" or "&lt;". m_ComF2 is filled
    ''' only for "&gt;&lt;".
    ''' </summary>
    Public m_CmpOp As String
    Public m_ComF1 As Double
    Public m_ComF2 As Double
    Public m_TypeId As Integer
    ''' <summary>
    ''' For identifier type 1 this is the identifier followed by the country code; for any other
    ''' type it is the identifier alone.
    ''' </summary>
    Public m_CodeID As String
    Public m_ISOCountry As String

    ''' <summary>
    ''' Wraps the message in an ApplicationException and throws it, so this method never returns
    ''' normally.
    ''' </summary>
    Public Sub RaiseComException(ByVal p_strErrDesc As String)


        Throw New ApplicationException(p_strErrDesc)

    End Sub


    ''' <summary>
    ''' Returns True when the query runs, whether or not a row matched; with no match, only
    ''' m_RegleType and m_VirType change. Returns False when any step throws, including the
    ''' conversion of a NULL column value. In that case the fields stay filled up to the point of
    ''' failure.
    ''' </summary>
    Public Function LoadFromDatabase(ByRef p_objConn As ADODB.Connection, ByRef p_iVirType As Integer, ByRef p_iIDREG As Integer, ByRef p_iRegType As Integer, ByRef p_iIDAFF As Integer) As Boolean

        Dim rs As ADODB.Recordset = Nothing
        Dim objCmd As New ADODB.Command

        ' Set before the query because every branch below tests m_RegleType rather than the
        ' parameter.
        m_RegleType = p_iRegType
        m_VirType = p_iVirType

        Try


            objCmd.ActiveConnection = p_objConn
            ' The ids are appended as integers, so the text ends, for example, with "where IDAFF=7
            ' and IDREG=3". Only the first returned row is read.
            Dim strCmdText As String = "select PAYEUR,BANQUE,CPTE,IDNUM,IDSTR,CMP_OP,CMP_F1,CMP_F2,PAYS,TYPE_IDENT from RP_SCHEMA_REGLE_AFF where IDAFF=" & p_iIDAFF & " and IDREG=" & p_iIDREG

            objCmd.CommandText = strCmdText

            rs = objCmd.Execute

            ' With no row, all rule fields keep their values and the method still returns True.
            If Not rs.EOF Then


                'Les champs tiers seulement pour les types de regles 1,2,3,4,5,6
                If m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_CAT _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_ISODEV _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_MONTANT _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_NUM _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_ID _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_COND_MONT _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.ACH_CUST_AFF_ISODEV_ISOCOUNTRY Then

                    ' The payer is read for seven rule types. NOUVEAU_MANDAT_AFF_COND_MONT and any
                    ' other type skip it.
                    m_Payeur = CStr(rs.Fields.Item("PAYEUR").Value).Trim
                End If

                If m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_CAT Then
                    ' Charge catégorie bénéficiaire
                    m_IDCat = CInt(rs.Fields.Item("IDNUM").Value)
                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_ISODEV Then
                    ' Charge devise ISO
                    m_ISODevise = CStr(rs.Fields.Item("IDSTR").Value).Trim
                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_MONTANT Then
                    ' Charge condition sur montant
                    If CInt(rs.Fields.Item("CMP_OP").Value) = 1 Then
                        ' Operateur =
                        m_CmpOp = "="
                        ' Operator codes map 1 to "=", 2 to "><", 3 to ">" and 4 to "<". For
                        ' CMP_OP=2, CMP_F1=100 and CMP_F2=500, the rule holds "><", 100 and 500.
                        ' An unknown code leaves m_CmpOp and both bounds unchanged.
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                    ElseIf CInt(rs.Fields.Item("CMP_OP").Value) = 2 Then
                        ' Operateur entre
                        m_CmpOp = "><"
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                        m_ComF2 = CDbl(rs.Fields.Item("CMP_F2").Value)
                    ElseIf CInt(rs.Fields.Item("CMP_OP").Value) = 3 Then
                        ' Operateur >
                        m_CmpOp = ">"
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                    ElseIf CInt(rs.Fields.Item("CMP_OP").Value) = 4 Then
                        'Operateur <
                        m_CmpOp = "<"
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                    End If
                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_NUM Then
                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_ID Then

                    'Type identifant
                    m_TypeId = CInt(rs.Fields.Item("TYPE_IDENT").Value)
                    ' For example, IDSTR "ABC " and PAYS " FR" give m_CodeID "ABCFR", since each
                    ' part is trimmed before joining.
                    If m_TypeId = 1 Then 'IBAN
                        'Concaténation Identifiant + Code ISO pays 
                        m_CodeID = CStr(rs.Fields.Item("IDSTR").Value).Trim & CStr(rs.Fields.Item("PAYS").Value).Trim
                    Else
                        m_CodeID = CStr(rs.Fields.Item("IDSTR").Value).Trim
                    End If

                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_COND_MONT Then
                    ' Uses the same operator mapping as the amount rule above.
                    If CInt(rs.Fields.Item("CMP_OP").Value) = 1 Then
                        ' Operateur =
                        m_CmpOp = "="
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                    ElseIf CInt(rs.Fields.Item("CMP_OP").Value) = 2 Then
                        ' Operateur entre
                        m_CmpOp = "><"
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                        m_ComF2 = CDbl(rs.Fields.Item("CMP_F2").Value)
                    ElseIf CInt(rs.Fields.Item("CMP_OP").Value) = 3 Then
                        ' Operateur >
                        m_CmpOp = ">"
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                    ElseIf CInt(rs.Fields.Item("CMP_OP").Value) = 4 Then
                        'Operateur <
                        m_CmpOp = "<"
                        m_ComF1 = CDbl(rs.Fields.Item("CMP_F1").Value)
                    End If
                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.NOUVEAU_MANDAT_AFF_COND_MONT Then

                ElseIf m_RegleType = DTSCOMMONPAY.ERPRegleType.ACH_CUST_AFF_ISODEV_ISOCOUNTRY Then
                    'Devise/Pays client
                    'Devise ISO
                    m_ISODevise = CStr(rs.Fields.Item("IDSTR").Value).Trim
                    'ISOCountry
                    m_ISOCountry = CStr(rs.Fields.Item("PAYS").Value).Trim
                Else
                    'Pas de tiers
                End If


                'Les champs b?n?ficiaire seulement pour les types de règles 1,2,3,4,5,6
                If m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_CAT _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_ISODEV _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_MONTANT _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_NUM _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_ID _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.PAYEUR_AFF_COND_MONT _
                Or m_RegleType = DTSCOMMONPAY.ERPRegleType.ACH_CUST_AFF_ISODEV_ISOCOUNTRY Then

                    'affichée par DTSREGLHLP

                    m_BanqueAff = CStr(rs.Fields.Item("BANQUE").Value).Trim

                    ' Bank and account use the same seven rule types as the payer, so
                    ' PAYEUR_AFF_NUM loads only these three fields.
                    m_CpteAff = CStr(rs.Fields.Item("CPTE").Value).Trim

                End If

            End If

            ' Closing here, inside the Try, means a failed Close also makes the method return
            ' False.
            rs.Close()

            If (objCmd IsNot Nothing) Then
                objCmd = Nothing
            End If

            If (rs IsNot Nothing) Then
                rs = Nothing
            End If

        Catch ex As Exception

            If (objCmd IsNot Nothing) Then
                objCmd = Nothing
            End If

            If (rs IsNot Nothing) Then
                ' The recordset may not be open if Execute itself failed, so it is closed only
                ' when its state is open.
                If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
                rs = Nothing
            End If

            ' Any failure is reported only through this False; the exception's details are
            ' discarded.
            Return False

        End Try


        'OK
        Return True

    End Function
End Class
