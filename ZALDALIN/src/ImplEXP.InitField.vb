' Fills a Hashtable passed in by the caller with SELECT-list expressions for an export query. Each
' entry is keyed by a numeric field identifier held as a string, and the transaction type code
' picks which set is added. The mandate codes (3000, 3001, 3002, -3, -4), the file, history and
' status codes (2000 to 2005), the TFI codes (1000 to 1006), the mandate listing codes (-2, 20)
' and the beneficiary codes (0, -5) each have their own branch; any other code falls through to
' the transfer detail set. Date, IBAN and function-call expressions are written in the SQL dialect
' chosen by Dsn_FiType: 1 gives SQL Server syntax, 3 gives MySQL syntax only in the transfer
' branch, and other values give Oracle syntax. Any exception, including a key already present in
' the table, is re-raised as a COM exception tagged [9003].
Imports System.Xml


''' <summary>
''' The field-map builder below keeps no state of its own. The only shared value it changes is
''' WriteStackTrace, and it reads Dsn_FiType for every entry whose text depends on the database
''' dialect.
''' </summary>
Public Class ImplEXP
    Inherits BASE

#Region "   METHODES PRIVEES    "

    '***************************************************************************************
    'PROCEDURE PRIVEE m_InitField :
    '       INITIALISATION DES FIELDS POUR REQUETES DATABASE EN MODE EXPORT
    '                       
    'PARAMETRES D'ENTREE: p_strTransType= Type de mandat BDD     
    'PARAMETRES DE SORTIE: NEANT                         
    '***************************************************************************************
    Private Sub m_InitField(ByRef p_objField As Hashtable, ByVal p_strTransType As String)

        ' m_InitField only adds entries and never clears or reads p_objField, so the caller must
        ' pass an existing Hashtable that holds none of the keys of the chosen branch.
        ' Hashtable.Add throws on a duplicate key, and a Nothing table makes the first Add fail;
        ' both cases land in the Catch below. Keys are numeric strings such as "901". Values are
        ' column expressions ready to paste into a SELECT list, often ending with an AS alias.
        ' Within one call a key is added at most once, because each code reaches exactly one
        ' branch.
        Try

            'SI TYPE TRANSACTION ="3000" ALORS TYPE DE MANDAT Débiteur
            'SI TYPE TRANSACTION ="3001" ALORS TYPE DE MANDAT Créancier
            'SI TYPE TRANSACTION ="3002" ALORS TYPE mandat évenement
            'SI TYPE TRANSACTION ="-3" ALORS TYPE MANDAT DEBITEUR OPTION D'UN MANDAT  FICHIER XML
            'SI TYPE TRANSACTION ="-4" ALORS TYPE MANDAT CREANCIER OPTION D'UN MANDAT FICHIER XML
            If p_strTransType = "3000" OrElse p_strTransType = "3001" OrElse p_strTransType = "3002" OrElse p_strTransType = "-4" OrElse p_strTransType = "-3" Then

                ' Codes 3000 and -4 share the ICS columns 902 to 907. They differ only in what key
                ' 901 holds (ENTITE.NOM for 3000, ICS.CREAN for -4) and in key 908, which only -4
                ' gets. The outer test has already narrowed the value to the five mandate codes,
                ' so this If/ElseIf chain always matches one of its three arms.
                If p_strTransType = "3000" OrElse p_strTransType = "-4" Then

                    'CREANCIER
                    If p_strTransType = "3000" Then
                        'CREANCIER
                        p_objField.Add("901", "ENTITE.NOM")
                    Else
                        'MANDAT DEBITEUR OPTION D'UN MANDAT
                        p_objField.Add("901", "ICS.CREAN")
                        ' ICS.ICSLOGO is added under 908 only for -4, so a reader asking for key
                        ' 908 with code 3000 finds no entry.
                        p_objField.Add("908", "ICS.ICSLOGO")
                    End If
                    ' Keys 902 to 906 return the ICS country, KEYCTRL, CODE, NNE and IDCREAN as
                    ' separate columns. The 3001 branch instead joins four of them into one
                    ' CREAN_ICS value under 841.
                    p_objField.Add("902", "ICS.COUNTRY")
                    p_objField.Add("903", "ICS.KEYCTRL")
                    p_objField.Add("904", "ICS.CODE")
                    p_objField.Add("905", "ICS.NNE")
                    p_objField.Add("906", "ICS.IDCREAN")
                    p_objField.Add("907", "ICS.USEDEFAULT")

                ElseIf p_strTransType = "3001" OrElse p_strTransType = "-3" Then

                    'DEBITEUR
                    If p_strTransType = "3001" Then
                        'DEBITEUR
                        p_objField.Add("802", "ENTITE.NOM")
                        ' ODBC {fn concat} takes exactly two arguments, so three address lines
                        ' need two nested calls: ADRESSE1 and ADRESSE2 are joined first, then
                        ' ADRESSE3 is appended. For lines 'A', 'B' and 'C' the result is 'ABC',
                        ' with no separator between the lines, exposed under the alias CREAN_ADDR.
                        p_objField.Add("803", "{fn concat ({fn concat (SIGN_ENT.ADRESSE1,SIGN_ENT.ADRESSE2)},SIGN_ENT.ADRESSE3)} AS CREAN_ADDR")
                        p_objField.Add("804", "SIGN_ENT.VILLE")
                        p_objField.Add("805", "SIGN_ENT.CODE_POSTAL")
                        p_objField.Add("806", "SIGN_ENT.CODEPAYS")
                        p_objField.Add("819", "MDTMASTER.DATE_TIME_CREA")
                        p_objField.Add("821", "MDTMASTER.SOURCE")
                        p_objField.Add("822", "MDTMASTER.STATUS")
                        ' Three nested concats join COUNTRY, KEYCTRL, CODE and IDCREAN in that
                        ' order into the single column CREAN_ICS. The same expression is used
                        ' under key 1003 for code 3002. For example, 'FR', '12', 'ZZZ' and
                        ' '123456' give 'FR12ZZZ123456'.
                        p_objField.Add("841", "{fn concat ({fn concat ({fn concat (ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS CREAN_ICS")
                        ' Only 3001 reads SEQ and DATECREA from MDTEUTILSDDLAST, so any query that
                        ' selects these entries has to name that table for 3001; code -3 never
                        ' refers to it.
                        p_objField.Add("851", "MDTEUTILSDDLAST.SEQ")

                        ' Dsn_FiType 1 selects SQL Server CONVERT style 101, which yields
                        ' mm/dd/yyyy. Any other value, 3 included, takes the TO_CHAR form. Both
                        ' forms give the same text under the DATECREA alias.
                        If Dsn_FiType = 1 Then
                            'MSSQL
                            p_objField.Add("852", "convert(varchar,MDTEUTILSDDLAST.DATECREA,101) AS DATECREA")
                        Else
                            'ORACLE
                            p_objField.Add("852", "TO_CHAR(MDTEUTILSDDLAST.DATECREA, 'MM/DD/YYYY') AS DATECREA")
                        End If

                    Else
                        'MANDAT DEBITEUR OPTION D'UN MANDAT

                        p_objField.Add("823", "MDTMASTER.PAYE")
                        ' Code -3 takes payee and payer from MDTMASTER and the ICS columns one by
                        ' one under keys 843 to 850. These are the same columns that -4 stores
                        ' under 901 to 908, only with different key numbers.
                        p_objField.Add("824", "MDTMASTER.PAYEUR")
                        p_objField.Add("843", "ICS.COUNTRY")
                        p_objField.Add("844", "ICS.KEYCTRL")
                        p_objField.Add("845", "ICS.CODE")
                        p_objField.Add("846", "ICS.IDCREAN")
                        p_objField.Add("847", "ICS.ICSLOGO")
                        p_objField.Add("848", "ICS.CREAN")
                        p_objField.Add("849", "ICS.NNE")
                        p_objField.Add("850", "ICS.USEDEFAULT")

                    End If

                    ' Everything from here to 854 is added for both 3001 and -3: the reference,
                    ' the beneficiary address block, the IBAN, the dates, the contract columns and
                    ' the contact columns. None of these keys repeats one added in the 3001 or -3
                    ' sub-branch above, which the Add calls require.
                    p_objField.Add("801", "MDTMASTER.REFERENCE")
                    p_objField.Add("855", "MDTMASTER.REFBEFMIGR")
                    p_objField.Add("807", "BENEF.BENEF_LABEL")
                    p_objField.Add("808", "BENEF.BENEF_ADDRESS")
                    p_objField.Add("809", "BENEF.BENEF_TOWN")
                    p_objField.Add("842", "BENEF.BENEF_POST_CODE")
                    p_objField.Add("810", "BENEF.BENEF_COUNTRY")
                    p_objField.Add("815", "BENEF.BENEF_BIC_CODE")

                    ' Key 816 builds the payer IBAN text as BENEF_BANK_COUNTRY, then whatever
                    ' CALCULCLEIBAN returns for that country and RIB, then the RIB itself. If the
                    ' country is 'FR' and the function returns '76', a RIB 'X' gives 'FR76X'. SQL
                    ' Server needs the dbo schema prefix to call a scalar user function; the other
                    ' dialect calls it unqualified.
                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("816", "{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,dbo.CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYOR_IBANACCT")
                    Else
                        'ORACLE
                        p_objField.Add("816", "{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYOR_IBANACCT")
                    End If

                    p_objField.Add("817", "MDTMASTER.RECURRENCE")

                    ' DATE_SIGN is formatted month first, as style 101 or 'MM/DD/YYYY', like every
                    ' date in the mandate branches. The transfer branch further down formats day
                    ' first, so day 7 of month 2 reads '02/07/yyyy' here and '07/02/yyyy' there.
                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("818", "convert(varchar,MDTMASTER.DATE_SIGN,101) AS DATE_SIGN")
                    Else
                        'ORACLE
                        p_objField.Add("818", "TO_CHAR(MDTMASTER.DATE_SIGN, 'MM/DD/YYYY') AS DATE_SIGN")

                    End If

                    ' DATE_SIGN_WHERE and DATE_MIGR_FLAG are taken as stored, without the dialect
                    ' switch that wraps DATE_SIGN and DATE_MIGR.
                    p_objField.Add("827", "MDTMASTER.DATE_SIGN_WHERE")

                    p_objField.Add("828", "MDTMASTER.DATE_MIGR_FLAG")

                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("829", "convert(varchar,MDTMASTER.DATE_MIGR,101) AS DATE_MIGR")
                    Else
                        'ORACLE
                        p_objField.Add("829", "TO_CHAR(MDTMASTER.DATE_MIGR, 'MM/DD/YYYY') AS DATE_MIGR")
                    End If

                    ' Keys 830 to 840 are plain MDTMASTER columns passed through unchanged. They
                    ' are numbered in order but were added after 818 to 829, so the insertion
                    ' sequence does not follow the keys.
                    p_objField.Add("830", "MDTMASTER.CNT_NUM_ID")
                    p_objField.Add("831", "MDTMASTER.CNT_DESC")
                    p_objField.Add("832", "MDTMASTER.CNT_ID_DEB")
                    p_objField.Add("833", "MDTMASTER.CNT_DEB_PAY_FOR_NAME")
                    p_objField.Add("834", "MDTMASTER.CNT_DEB_PAY_FOR_ID")
                    p_objField.Add("835", "MDTMASTER.CNT_CREAN_PAY_FOR_NAME")
                    p_objField.Add("836", "MDTMASTER.CNT_CREAN_PAY_FOR_ID")
                    p_objField.Add("837", "MDTMASTER.INFO_CPLT_BACK")
                    p_objField.Add("838", "MDTMASTER.INFO_CPLT_OTHER")
                    p_objField.Add("839", "MDTMASTER.INFO_CPLT_LANG")
                    p_objField.Add("840", "MDTMASTER.SCHEMASDD")

                    ' URLGEN, PAYEUR_EMAIL and PAYEUR_TELEPHONE close the shared mandate set under
                    ' 853, 811 and 854; the order of the Add calls has no effect on the table.
                    p_objField.Add("853", "MDTMASTER.URLGEN")

                    p_objField.Add("811", "MDTMASTER.PAYEUR_EMAIL")
                    p_objField.Add("854", "MDTMASTER.PAYEUR_TELEPHONE")

                ElseIf p_strTransType = "3002" Then

                    ' Code 3002 reads event rows from MDTEUTILSDD under its own keys 1001 to 1007.
                    ' The same numbers carry other meanings in the TFI branch, but the two
                    ' branches never run in the same call, so each key still reaches the table
                    ' once.
                    p_objField.Add("1001", "MDTEUTILSDD.REFERENCE")
                    p_objField.Add("1002", "MDTEUTILSDD.SCHEMASDD")
                    p_objField.Add("1003", "{fn concat ({fn concat ({fn concat (ICS.COUNTRY,ICS.KEYCTRL)},ICS.CODE)},ICS.IDCREAN)} AS CREAN_ICS")
                    p_objField.Add("1004", "BENEF.BENEF_LABEL")
                    p_objField.Add("1005", "MDTEUTILSDD.SEQ")
                    p_objField.Add("1006", "MDTEUTILSDD.REFTRN")

                    ' DATEUTIL follows the same month-first rule and the same two-way dialect
                    ' switch as the other mandate dates.
                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("1007", "convert(varchar,MDTEUTILSDD.DATEUTIL,101) AS DATEUTIL")
                    Else
                        'ORACLE
                        p_objField.Add("1007", "TO_CHAR(MDTEUTILSDD.DATEUTIL, 'MM/DD/YYYY') AS DATEUTIL")
                    End If

                End If

                'SI TYPE TRANSACTION ="2000" ALORS TYPE DE WEBMEDIA demandé par TIERS POUR LE TELECHARGEMENT
            ElseIf p_strTransType = "2000" OrElse p_strTransType = "2001" OrElse p_strTransType = "2002" _
                OrElse p_strTransType = "2003" OrElse p_strTransType = "2004" OrElse p_strTransType = "2005" Then

                ' Codes 2000 to 2005 choose among four sets. 2002 takes the HST_TRS history
                ' columns. 2003 and 2005 take the transfer or remittance status columns. 2004
                ' takes the file columns with the status read from WMSTATUS_S_TFI. 2000 and 2001
                ' take the file columns with the status read from WMFILE itself.
                If p_strTransType = "2002" Then
                    'Correspond à la transaction Téléchargement identifiant par gestionnaire
                    p_objField.Add("4000", "HST_TRS.DATETIME")
                    ' Keys 4000 to 4008 belong to code 2002 alone; every one is a plain HST_TRS
                    ' column with no formatting or alias.
                    p_objField.Add("4001", "HST_TRS.DESCTRN")
                    p_objField.Add("4002", "HST_TRS.VPNAME")
                    p_objField.Add("4003", "HST_TRS.FUNCNAME")
                    p_objField.Add("4004", "HST_TRS.NUMREQINT")
                    p_objField.Add("4005", "HST_TRS.NUMSESS")
                    p_objField.Add("4006", "HST_TRS.TYPE")
                    p_objField.Add("4007", "HST_TRS.VTNAME")
                    p_objField.Add("4008", "HST_TRS.VUNAME")

                ElseIf p_strTransType = "2003" OrElse p_strTransType = "2005" Then
                    '********************CONSULTER STATUT VIREMENT Effectuee par gestionnaire ou tiers
                    If p_strTransType = "2003" Then
                        ' For 2003, a VIR_TYPE of 6 moves ACCT_FROM into the ACCTTO column and
                        ' puts a single space in ACCTFROM. Any other type, NULL included, keeps
                        ' both accounts where they are. Example: type 6 with ACCT_FROM 'A' gives
                        ' ACCTFROM ' ' and ACCTTO 'A'; type 1 gives ACCT_FROM and ACCT_TO
                        ' unchanged.
                        p_objField.Add("3000", "CASE WHEN VIR.VIR_TYPE = 6 THEN ' ' ELSE VIR.ACCT_FROM END AS ACCTFROM")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3001", "CASE WHEN VIR.VIR_TYPE = 6 THEN VIR.ACCT_FROM ELSE VIR.ACCT_TO END AS ACCTTO")
                    End If

                    If p_strTransType = "2003" Then
                        ' Keys 3002, 3009, 3010, 3011 and 3014 are filled for both codes but from
                        ' different tables: STATUS_VIR and VIR for 2003, STATUS_REMISE and REMISE
                        ' for 2005. The tests are separate Ifs rather than If/Else, yet each key
                        ' is still added once, because the value here is either 2003 or 2005.
                        p_objField.Add("3002", "STATUS_VIR.STATUS_DATE")
                    End If

                    If p_strTransType = "2005" Then
                        p_objField.Add("3002", "STATUS_REMISE.STATUS_DATE")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3003", "VIR.OP_DATE")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3004", "VIR.AMOUNT")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3005", "VIR.IDTRSVIR")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3006", "VIR.PAYEUR")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3007", "VIR.PAYE")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3008", "VIR.REFERENCE")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3009", "STATUS_VIR.STATUS")
                    End If

                    If p_strTransType = "2005" Then
                        p_objField.Add("3009", "STATUS_REMISE.STATUS")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3010", "VIR.VIR_TYPE")
                    End If

                    If p_strTransType = "2005" Then
                        p_objField.Add("3010", "REMISE.VIR_TYPE")
                    End If

                    If p_strTransType = "2003" Then
                        p_objField.Add("3011", "STATUS_VIR.STATUS_VUNAME")
                    End If

                    If p_strTransType = "2005" Then
                        p_objField.Add("3011", "STATUS_REMISE.STATUS_VUNAME")
                    End If

                    If p_strTransType = "2005" Then
                        ' The scalar subquery returns the DONORDRE of the VIR rows attached to
                        ' this remittance, with DISTINCT folding repeats into one value. It relies
                        ' on all VIR rows of one remittance sharing the same DONORDRE, since a
                        ' scalar subquery may yield at most one row.
                        p_objField.Add("3012", "(SELECT distinct(VIR.DONORDRE)FROM VIR WHERE VIR.IDREMISE = REMISE.IDREMISE) AS DONORDRE")
                    End If

                    If p_strTransType = "2005" Then
                        p_objField.Add("3013", "REMISE.LIB_REMISE")
                    End If

                    If p_strTransType = "2005" Then
                        p_objField.Add("3014", "REMISE.IDREMISE")
                    End If

                    If p_strTransType = "2003" Then
                        ' Key 3014 comes from the transfer row's IDREMISE for 2003 and from
                        ' REMISE.IDREMISE itself for 2005.
                        p_objField.Add("3014", "VIR.IDREMISE")
                    End If

                    If p_strTransType = "2005" Then
                        ' TOTARITH sums VIR.AMOUNT over all transfers of the remittance, so
                        ' amounts 100 and 250 give 350. When no transfer matches, SUM yields NULL
                        ' rather than 0.
                        p_objField.Add("3015", "(SELECT SUM(VIR.AMOUNT)FROM VIR WHERE VIR.IDREMISE = REMISE.IDREMISE) AS TOTARITH")
                    End If

                ElseIf p_strTransType = "2004" Then
                    'REPERTOIRE RAPPROCHEMENT TFI D'UN WEBMEDIA  Effectuee par gestionnaire ou tiers
                    p_objField.Add("2000", "WMFILE.REFTFI")
                    ' Code 2004 adds keys 2000 to 2020 but skips 2015. Status, status date and
                    ' status user come from WMSTATUS_S_TFI, so any query selecting these entries
                    ' has to name that table.
                    p_objField.Add("2001", "WMFILE.IDFIC")
                    p_objField.Add("2002", "WMFILE.VPNAME")
                    p_objField.Add("2003", "WMFILE.TYPEPTC")
                    p_objField.Add("2004", "WMFILE.VXNAME")
                    p_objField.Add("2005", "WMFILE.VCNAME")
                    p_objField.Add("2006", "WMFILE.VBNAME")
                    p_objField.Add("2007", "WMFILE.NAMEFICORI")
                    p_objField.Add("2008", "WMFILE.CORRID")
                    p_objField.Add("2009", "WMFILE.CONTRACTMODE")
                    p_objField.Add("2010", "WMSTATUS_S_TFI.STATUS")
                    p_objField.Add("2011", "WMFILE.REFEXT")
                    p_objField.Add("2012", "WMSTATUS_S_TFI.STATUS_DATE")
                    p_objField.Add("2013", "WMFILE.NBR_TRANS")
                    p_objField.Add("2014", "WMFILE.AMOUNT")
                    p_objField.Add("2016", "WMFILE.DATEEXEC")
                    p_objField.Add("2017", "WMFILE.URGENT")
                    p_objField.Add("2018", "WMFILE.APPORI")
                    p_objField.Add("2019", "WMFILE.REFANTTFI")
                    p_objField.Add("2020", "WMSTATUS_S_TFI.STATUS_VUNAME")

                Else
                    '**************************************************
                    'Consulter fichier d'un tiers/bank/gestionnaire
                    '**************************************************

                    If p_strTransType = "2000" Then
                        ' In this shared set, 2000 gets every file column, while 2001 lacks 2000,
                        ' 2008, 2013, 2014 and 2016 to 2019. Status and status date come from
                        ' WMFILE here rather than from WMSTATUS_S_TFI as for 2004, and key 2020 is
                        ' never added.
                        p_objField.Add("2000", "WMFILE.REFTFI")
                    End If
                    p_objField.Add("2001", "WMFILE.IDFIC")
                    p_objField.Add("2002", "WMFILE.VPNAME")
                    p_objField.Add("2003", "WMFILE.TYPEPTC")
                    p_objField.Add("2004", "WMFILE.VXNAME")
                    p_objField.Add("2005", "WMFILE.VCNAME")
                    p_objField.Add("2006", "WMFILE.VBNAME")
                    p_objField.Add("2007", "WMFILE.NAMEFICORI")
                    If p_strTransType = "2000" Then
                        p_objField.Add("2008", "WMFILE.CORRID")
                    End If
                    p_objField.Add("2009", "WMFILE.CONTRACTMODE")
                    p_objField.Add("2010", "WMFILE.STATUS")
                    p_objField.Add("2011", "WMFILE.REFEXT")
                    p_objField.Add("2012", "WMFILE.STATUS_DATE")
                    If p_strTransType = "2000" Then
                        p_objField.Add("2013", "WMFILE.NBR_TRANS")
                    End If
                    If p_strTransType = "2000" Then
                        p_objField.Add("2014", "WMFILE.AMOUNT")
                    End If
                    If p_strTransType = "2000" Then
                        p_objField.Add("2016", "WMFILE.DATEEXEC")
                    End If
                    If p_strTransType = "2000" Then
                        p_objField.Add("2017", "WMFILE.URGENT")
                    End If
                    If p_strTransType = "2000" Then
                        p_objField.Add("2018", "WMFILE.APPORI")
                    End If
                    If p_strTransType = "2000" Then
                        p_objField.Add("2019", "WMFILE.REFANTTFI")
                    End If

                End If

            ElseIf p_strTransType = "1000" OrElse p_strTransType = "1001" OrElse p_strTransType = "1002" OrElse _
                p_strTransType = "1003" OrElse p_strTransType = "1004" Or p_strTransType = "1005" OrElse p_strTransType = "1006" Then

                ' Codes 1000 to 1006 all get the same S_TFI set under keys 1001 to 1030; nothing
                ' inside this branch depends on which of those codes was passed.
                p_objField.Add("1001", "S_TFI.APP_TFI")
                p_objField.Add("1002", "S_TFI.VPS_TFI")
                p_objField.Add("1003", "S_TFI.PROL_TFI")
                p_objField.Add("1004", "S_TFI.VFS_TFI")
                p_objField.Add("1005", "S_TFI.VC_TFI")
                p_objField.Add("1006", "S_TFI.BNK_TFI")
                p_objField.Add("1007", "S_TFI.FILN_TFI")
                p_objField.Add("1008", "S_TFI.SIZE_TFI")
                p_objField.Add("1009", "S_TFI.CRED_TFI")
                p_objField.Add("1010", "S_TFI.PRED_TFI")
                ' RAN_TFI and NBPTR_TFI are joined with ' / ' between them, so values 2 and 3 read
                ' '2 / 3' in the S_TFI_SIGNATURES column.
                p_objField.Add("1011", "{fn concat ({fn concat (S_TFI.RAN_TFI,' / ')},S_TFI.NBPTR_TFI)} AS S_TFI_SIGNATURES")
                p_objField.Add("1012", "S_TFI.REFEXT_TFI")
                p_objField.Add("1013", "S_TFI.REFANT_TFI")
                ' The CASE keeps the later of the two signature dates: S1D_TFI when it is greater,
                ' otherwise S2D_TFI. If either date is NULL the comparison is not true, so S2D_TFI
                ' is returned even when it is the NULL one.
                p_objField.Add("1014", "CASE WHEN S_TFI.S1D_TFI > S_TFI.S2D_TFI THEN S_TFI.S1D_TFI ELSE S_TFI.S2D_TFI END AS S_TFI_DATESIGN")

                ' Keys 1015 and 1016 select the literal 1, so every row carries the constant 1 in
                ' those two positions.
                p_objField.Add("1015", "1")

                p_objField.Add("1016", "1")

                p_objField.Add("1017", "S_TFI.TOT_TFI")

                p_objField.Add("1018", "S_TFI.RECTO_TFI")
                p_objField.Add("1019", "S_TFI.DESCRIPT_TFI")
                p_objField.Add("1020", "S_TFI.REF0_TFI")
                p_objField.Add("1021", "S_TFI.REF1_TFI")
                p_objField.Add("1022", "S_TFI.REF2_TFI")
                p_objField.Add("1023", "S_TFI.REF3_TFI")
                p_objField.Add("1024", "S_TFI.REF4_TFI")
                p_objField.Add("1025", "S_TFI.REF5_TFI")
                p_objField.Add("1026", "S_TFI.REF6_TFI")
                p_objField.Add("1027", "S_TFI.REF7_TFI")
                p_objField.Add("1028", "S_TFI.REF8_TFI")
                p_objField.Add("1029", "S_TFI.REF9_TFI")
                p_objField.Add("1030", "S_TFI.AMOUNTDEV_TFI")

            ElseIf p_strTransType = "-2" Then

                ' Code -2 takes ten MANDAT entries: 701, 706, 717, 718 and 723 to 728. Code 20
                ' below fills the same keys with the same expressions, so a reader keyed on these
                ' numbers sees the same column for either code.
                p_objField.Add("701", "MANDAT.REFERENCE")
                p_objField.Add("706", "MANDAT.IDCREAN")
                p_objField.Add("723", "MANDAT.PAYE")
                p_objField.Add("724", "MANDAT.PAYEUR")
                p_objField.Add("717", "MANDAT.RECURRENCE")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("718", "convert(varchar,MANDAT.DATE_SIGN,101) AS DATE_SIGN")
                Else
                    'ORACLE
                    p_objField.Add("718", "TO_CHAR(MANDAT.DATE_SIGN, 'MM/DD/YYYY') AS DATE_SIGN")

                End If

                p_objField.Add("725", "MANDAT.REFBEFMIGR")

                p_objField.Add("726", "MANDAT.DATE_MIGR_FLAG")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("727", "convert(varchar,MANDAT.DATE_MIGR,101) AS DATE_MIGR")
                Else
                    'ORACLE
                    p_objField.Add("727", "TO_CHAR(MANDAT.DATE_MIGR, 'MM/DD/YYYY') AS DATE_MIGR")
                End If

                p_objField.Add("728", "MANDAT.CNT_DESC")

            ElseIf p_strTransType = "20" Then

                ' Code 20 fills keys 701 to 728. Joined columns get AS aliases such as PAYEE_NAME
                ' or PAYOR_TOWN, so values from ENTITE, SIGN_ENT and BENEF come out under distinct
                ' column names.
                p_objField.Add("701", "MANDAT.REFERENCE")
                p_objField.Add("702", "ENTITE.NOM AS PAYEE_NAME")
                p_objField.Add("703", "{fn concat ({fn concat (SIGN_ENT.ADRESSE1, SIGN_ENT.ADRESSE2)},SIGN_ENT.ADRESSE3)} AS PAYEE_ADDRESS")
                p_objField.Add("704", "SIGN_ENT.VILLE AS PAYEE_TOWN")
                p_objField.Add("705", "SIGN_ENT.CODEPAYS AS PAYEE_COUNTRYCODE")
                p_objField.Add("706", "MANDAT.IDCREAN")
                p_objField.Add("707", "BENEF.BENEF_LABEL AS PAYOR_NAME")
                p_objField.Add("708", "BENEF.BENEF_ADDRESS AS PAYOR_ADDR")
                p_objField.Add("709", "BENEF.BENEF_TOWN AS PAYOR_TOWN")
                p_objField.Add("710", "BENEF.BENEF_COUNTRY AS PAYOR_COUNTRYCODE")
                p_objField.Add("711", "BENEF.BENEF_BANK_NAME AS PAYOR_BANKNAME")
                p_objField.Add("712", "BENEF.BENEF_BANK_ADDRESS AS PAYOR_BANKADDR")
                p_objField.Add("713", "BENEF.BENEF_BANK_TOWN AS PAYOR_BANKTOWN")
                p_objField.Add("714", "BENEF.BENEF_BANK_COUNTRY AS PAYOR_BANKCOUNTRYCODE")
                p_objField.Add("715", "BENEF.BENEF_BIC_CODE AS PAYOR_BANKCODEBIC")

                ' Key 716 uses the same country, CALCULCLEIBAN result and RIB construction as key
                ' 816, under the same PAYOR_IBANACCT alias.
                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("716", "{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,dbo.CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYOR_IBANACCT")
                Else
                    'ORACLE
                    p_objField.Add("716", "{fn concat ({fn concat (BENEF.BENEF_BANK_COUNTRY,CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,BENEF.BENEF_RIB))},BENEF.BENEF_RIB)} AS PAYOR_IBANACCT")
                End If

                p_objField.Add("717", "MANDAT.RECURRENCE")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("718", "convert(varchar,MANDAT.DATE_SIGN,101) AS DATE_SIGN")
                Else
                    'ORACLE
                    p_objField.Add("718", "TO_CHAR(MANDAT.DATE_SIGN, 'MM/DD/YYYY') AS DATE_SIGN")
                End If


                ' The SQL Server form joins style 101 (mm/dd/yyyy) and style 108 (hh:mi:ss) with a
                ' space, giving the same text as the Oracle mask 'MM/DD/YYYY HH24:MI:SS'. A
                ' creation at 14:05:09 on day 7 of month 2 reads '02/07/yyyy 14:05:09' in both.
                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("719", "convert(varchar,MANDAT.DATE_TIME_CREA,101) + ' ' + convert(varchar,MANDAT.DATE_TIME_CREA,108) AS DATE_TIME_CREA")
                Else
                    'Oracle
                    p_objField.Add("719", "TO_CHAR(MANDAT.DATE_TIME_CREA, 'MM/DD/YYYY HH24:MI:SS') AS DATE_TIME_CREA")
                End If

                ' DATELASTMDF is read from MANDATHST rather than MANDAT, so any query using key
                ' 720 has to name MANDATHST. Its format matches DATE_TIME_CREA.
                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("720", "convert(varchar,MANDATHST.DATE_TIME_CREA,101) + ' ' + convert(varchar,MANDATHST.DATE_TIME_CREA,108) AS DATELASTMDF")
                Else
                    'Oracle
                    p_objField.Add("720", "TO_CHAR(MANDATHST.DATE_TIME_CREA, 'MM/DD/YYYY HH24:MI:SS') AS DATELASTMDF")
                End If

                p_objField.Add("721", "MANDAT.SOURCE")
                p_objField.Add("722", "MANDAT.STATUS")
                p_objField.Add("723", "MANDAT.PAYE")
                p_objField.Add("724", "MANDAT.PAYEUR")
                p_objField.Add("725", "MANDAT.REFBEFMIGR")
                p_objField.Add("726", "MANDAT.DATE_MIGR_FLAG")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("727", "convert(varchar,MANDAT.DATE_MIGR,101) AS DATE_MIGR")
                Else
                    'ORACLE
                    p_objField.Add("727", "TO_CHAR(MANDAT.DATE_MIGR, 'MM/DD/YYYY') AS DATE_MIGR")
                End If

                p_objField.Add("728", "MANDAT.CNT_DESC")

            ElseIf p_strTransType = "0" OrElse p_strTransType = "-5" Then

                '******CREER BENEFICIAIRE & MODIFIER BENEFICIAIRE******

                p_objField.Add("186", "BENEF.TYPE")
                ' Codes 0 and -5 get the beneficiary record under keys 186 to 225 plus 242. These
                ' numbers are separate from the transfer-branch keys that read the same BENEF
                ' columns.
                p_objField.Add("187", "BENEF.BENEF_NAME")
                p_objField.Add("188", "BENEF.ID_NATIONAL")
                p_objField.Add("189", "BENEF.BENEF_ID_OTHER_TYPE")
                p_objField.Add("190", "BENEF.BENEF_ID_OTHER")
                p_objField.Add("191", "BENEF.BENEF_ADDRESS")
                p_objField.Add("192", "BENEF.BENEF_POST_CODE")
                p_objField.Add("193", "BENEF.BENEF_TOWN")
                p_objField.Add("194", "BENEF.BENEF_COUNTRY")
                p_objField.Add("195", "BENEF.BENEF_NON_RESIDENT")
                p_objField.Add("196", "BENEF.BENEF_INTERLOCUTEUR")
                p_objField.Add("197", "BENEF.BENEF_SERVICE")
                p_objField.Add("198", "BENEF.BENEF_TELEPHONE")
                p_objField.Add("199", "BENEF.BENEF_FAX")
                p_objField.Add("200", "BENEF.BENEF_EMAIL")
                p_objField.Add("201", "BENEF.BENEF_CODE_PROV")
                p_objField.Add("202", "BENEF.BENEF_STATE")
                p_objField.Add("203", "BENEF.PROPRIO_COMPTE")
                p_objField.Add("204", "BENEF.NOM_PROPRIO")
                p_objField.Add("205", "BENEF.ADDR_PROPRIO")
                p_objField.Add("206", "BENEF.CP_PROPRIO")
                p_objField.Add("207", "BENEF.VILLE_PROPRIO")
                p_objField.Add("208", "BENEF.AUTH_NUMBER")
                p_objField.Add("209", "BENEF.BENEF_BANK_NAME")
                p_objField.Add("210", "BENEF.BANK_ID_OTHER_TYPE")
                p_objField.Add("211", "BENEF.BANK_ID_OTHER")
                p_objField.Add("212", "BENEF.BENEF_BANK_ADDRESS")
                p_objField.Add("213", "BENEF.BENEF_BANK_POST_CO")
                p_objField.Add("214", "BENEF.BENEF_BANK_TOWN")
                p_objField.Add("215", "BENEF.BENEF_BANK_COUNTRY")
                p_objField.Add("216", "BENEF.BENEF_BIC_CODE")
                p_objField.Add("242", "BENEF.BENEF_BIC_CODE1")
                p_objField.Add("217", "BENEF.POSTAL_ACCOUNT")
                p_objField.Add("218", "BENEF.BANK_CODE_PROV")
                p_objField.Add("219", "BENEF.BANK_STATE")
                p_objField.Add("220", "BENEF.BENEF_RIB_TYPE")

                ' Key 221 passes CALCULCLEIBAN an account string that depends on the bank country.
                ' For the eight listed countries, it is the first four characters of
                ' BENEF_BIC_CODE1 followed by the RIB; when BIC_CODE1 is shorter than four
                ' characters or NULL, BENEF_BIC_CODE supplies them. Every other country passes the
                ' RIB alone. Example: 'GB', BIC_CODE1 'ABCDGB2L' and RIB '12345678' give
                ' 'ABCD12345678'. SQL Server spells the length function len, the other form
                ' length.
                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("221", "dbo.CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,CASE WHEN BENEF.BENEF_BANK_COUNTRY in ('BG','GI','IE','NL','RO','GB','MT','LV') THEN CASE WHEN len(BENEF.BENEF_BIC_CODE1) >= 4 THEN {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE1,4)},BENEF.BENEF_RIB)} ELSE {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE,4)},BENEF.BENEF_RIB)} END ELSE BENEF.BENEF_RIB END) AS BENEF_IBANKEY")
                Else
                    'ORACLE
                    p_objField.Add("221", "CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,CASE WHEN BENEF.BENEF_BANK_COUNTRY in ('BG','GI','IE','NL','RO','GB','MT','LV') THEN CASE WHEN length(BENEF.BENEF_BIC_CODE1) >= 4 THEN {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE1,4)},BENEF.BENEF_RIB)} ELSE {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE,4)},BENEF.BENEF_RIB)} END ELSE BENEF.BENEF_RIB END) AS BENEF_IBANKEY")
                End If

                p_objField.Add("222", "BENEF.BENEF_RIB")
                p_objField.Add("223", "BENEF.DEVISE_ACCT")
                p_objField.Add("224", "BENEF.DOM_ACCT")
                p_objField.Add("225", "BENEF.BENEF_LABEL")

            Else

                '******CONSULTER FICHE VIREMENT******

                p_objField.Add("1", "VIR.VIR_TYPE")
                ' Any code not matched above reaches this transfer branch, not only 1, 2, 5 and 6.
                ' Keys 1 to 7 and 176 are common to all of them.
                p_objField.Add("2", "VIR.IDTRSVIR")
                p_objField.Add("3", "CAT_TRANS_PAY.LIBELLE AS LABEL")
                p_objField.Add("4", "VIR.STATUS")
                ' SOURCE becomes the text '0' when it equals 0, and '1' for anything else, NULL
                ' included, because NULL = 0 is not true.
                p_objField.Add("5", "CASE WHEN VIR.SOURCE = 0 THEN '0' ELSE '1' END AS SOURCE")
                p_objField.Add("176", "VIR.IDBATCH")
                p_objField.Add("6", "VIR.BANKEMET")
                p_objField.Add("7", "VIR.DONORDRE")

                ' For code 6, the beneficiary columns 8 to 34 come from BENEF, and key 229 calls
                ' getBenefData on VIR.DESTINATAIRE. For every other code, keys 9 to 34 are filled
                ' from the payer's enterprise, agency and account tables instead. The meaning of a
                ' key therefore depends on the code passed.
                If p_strTransType = "6" Then

                    '**************************************************************
                    'Type transation = 6 si Bénéficiaire est PSP - Divers Débiteurs
                    '**************************************************************

                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("229", "dbo.getBenefData(VIR.DESTINATAIRE,VIR.VPNAME,229,VIR.IS_DESTINATAIRE_TIERS_OCC,VIR.IDTRSVIR) AS DESTINATAIRE_LABEL")
                    Else
                        'ORACLE
                        p_objField.Add("229", "getBenefData(VIR.DESTINATAIRE,VIR.VPNAME,229,VIR.IS_DESTINATAIRE_TIERS_OCC,VIR.IDTRSVIR) AS DESTINATAIRE_LABEL")
                    End If

                    p_objField.Add("175", "VIR.DESTINATAIRE")

                    p_objField.Add("8", "VIR.BENEF_NAME")
                    ' Under code 6, key 226 holds BENEF.BENEF_LABEL; every other code stores
                    ' VIR.PAYEUR under the same key.
                    p_objField.Add("226", "BENEF.BENEF_LABEL")
                    p_objField.Add("9", "BENEF.ID_NATIONAL")
                    p_objField.Add("10", "BENEF.BENEF_ID_OTHER_TYPE")
                    p_objField.Add("11", "BENEF.BENEF_ID_OTHER")
                    p_objField.Add("12", "BENEF.BENEF_ADDRESS")
                    p_objField.Add("13", "BENEF.BENEF_POST_CODE")
                    p_objField.Add("153", "BENEF.BENEF_CODE_PROV")
                    p_objField.Add("14", "BENEF.BENEF_TOWN")
                    p_objField.Add("154", "BENEF.BENEF_STATE")
                    p_objField.Add("15", "BENEF.BENEF_COUNTRY")
                    p_objField.Add("16", "BENEF.BENEF_NON_RESIDENT")
                    p_objField.Add("17", "BENEF.BENEF_INTERLOCUTEUR")
                    p_objField.Add("18", "BENEF.BENEF_SERVICE")
                    p_objField.Add("19", "BENEF.BENEF_TELEPHONE")
                    p_objField.Add("20", "BENEF.BENEF_FAX")
                    p_objField.Add("21", "BENEF.BENEF_EMAIL")
                    p_objField.Add("22", "BENEF.BENEF_BANK_NAME")
                    p_objField.Add("23", "BENEF.BANK_ID_OTHER_TYPE")
                    p_objField.Add("24", "BENEF.BANK_ID_OTHER")
                    p_objField.Add("25", "BENEF.BENEF_BANK_ADDRESS")
                    p_objField.Add("26", "BENEF.BENEF_BANK_POST_CO")
                    p_objField.Add("152", "BENEF.BANK_CODE_PROV")
                    p_objField.Add("27", "BENEF.BENEF_BANK_TOWN")
                    p_objField.Add("155", "BENEF.BANK_STATE")
                    p_objField.Add("28", "BENEF.BENEF_BANK_COUNTRY")
                    p_objField.Add("29", "BENEF.BENEF_BIC_CODE")
                    p_objField.Add("243", "BENEF.BENEF_BIC_CODE1")
                    ' Key 31 that follows uses the same BIC-prefix rule as key 221: listed
                    ' countries take four BIC characters before the RIB, falling back to
                    ' BENEF_BIC_CODE when BIC_CODE1 is shorter than four characters.
                    p_objField.Add("30", "BENEF.BENEF_RIB_TYPE")

                    'changement longueur du Digit BIC Code
                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("31", "dbo.CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,CASE WHEN BENEF.BENEF_BANK_COUNTRY in ('BG','GI','IE','NL','RO','GB','MT','LV') THEN CASE WHEN len(BENEF.BENEF_BIC_CODE1) >=4 THEN {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE1,4)},BENEF.BENEF_RIB)} ELSE {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE,4)},BENEF.BENEF_RIB)} END ELSE BENEF.BENEF_RIB END) AS BENEF_IBANKEY")

                    Else
                        'ORACLE
                        p_objField.Add("31", "CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,CASE WHEN BENEF.BENEF_BANK_COUNTRY in ('BG','GI','IE','NL','RO','GB','MT','LV') THEN CASE WHEN length(BENEF.BENEF_BIC_CODE1) >= 4 THEN {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE1,4)},BENEF.BENEF_RIB)} ELSE {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE,4)},BENEF.BENEF_RIB)} END ELSE BENEF.BENEF_RIB END) AS BENEF_IBANKEY")

                    End If

                    p_objField.Add("32", "BENEF.BENEF_RIB")
                    p_objField.Add("33", "BENEF.DEVISE_ACCT")
                    p_objField.Add("34", "BENEF.DOM_ACCT")

                    ' {fn SIGN} turns PROPRIO_COMPTE into -1, 0 or 1, so a stored 5 is exported as
                    ' 1 and a 0 stays 0.
                    p_objField.Add("164", "{fn SIGN(BENEF.PROPRIO_COMPTE)} AS PROPRIO_COMPTE")
                    p_objField.Add("165", "BENEF.NOM_PROPRIO")
                    p_objField.Add("166", "BENEF.ADDR_PROPRIO")
                    p_objField.Add("167", "BENEF.CP_PROPRIO")
                    p_objField.Add("168", "BENEF.VILLE_PROPRIO")

                    ' ECO_MOTIF has its own key 249 only for code 6. Every transfer code also sees
                    ' it through the fallback inside key 110.
                    p_objField.Add("249", "VIR.ECO_MOTIF")

                Else

                    p_objField.Add("36", "VIR.BENEF_NAME")

                    ' As with key 229 in the code 6 path, getBenefData receives its own key number
                    ' (227 here) as the third argument. The other arguments are the transfer's
                    ' BENEF_NAME, VPNAME, its IS_BENEF_NAME_TIERS_OCC column and IDTRSVIR. Only
                    ' SQL Server gets the dbo prefix.
                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("227", "dbo.getBenefData(VIR.BENEF_NAME,VIR.VPNAME,227,VIR.IS_BENEF_NAME_TIERS_OCC,VIR.IDTRSVIR) AS VIR_BENEF_LABEL")
                    Else
                        'ORACLE
                        p_objField.Add("227", "getBenefData(VIR.BENEF_NAME,VIR.VPNAME,227,VIR.IS_BENEF_NAME_TIERS_OCC,VIR.IDTRSVIR) AS VIR_BENEF_LABEL")
                    End If

                    ' Keys 9 to 34 here reuse the code 6 beneficiary key numbers but read the
                    ' payer through the ENT_PAYEUR, AG_PAYEUR and CPTE_PAYEUR aliases. Each column
                    ' gets an AS name prefixed with its alias, so same-named columns from
                    ' different tables stay apart.
                    p_objField.Add("226", "VIR.PAYEUR")
                    p_objField.Add("9", "ENT_PAYEUR.ID_ENTREPRISE AS ENT_PAYEUR_ID_ENTREPRISE")
                    p_objField.Add("10", "ENT_PAYEUR.TYPE_AUTRE_IDENT AS ENT_PAYEUR_TYPE_AUTRE_IDENT")
                    p_objField.Add("11", "ENT_PAYEUR.ID_ENTREPRISE_OTHE AS ENT_PAYEUR_ID_ENTREPRISE_OTHE")
                    ' Only two enterprise address lines are joined here, with one concat call. The
                    ' agency address under 25 nests two calls so that ADRESSE3 is appended as
                    ' well.
                    p_objField.Add("12", "{fn concat (ENT_PAYEUR.ADRESSE1, ENT_PAYEUR.ADRESSE2)} AS ENT_PAYEUR_ADDRESS")
                    p_objField.Add("13", "ENT_PAYEUR.CODE_POSTAL AS ENT_PAYEUR_CODE_POSTAL")
                    p_objField.Add("153", "ENT_PAYEUR.REGION AS ENT_PAYEUR_REGION")
                    p_objField.Add("14", "ENT_PAYEUR.VILLE AS ENT_PAYEUR_VILLE")
                    p_objField.Add("154", "ENT_PAYEUR.ETAT AS ENT_PAYEUR_ETAT")
                    ' {fn rtrim} strips trailing spaces from the country, agency code, BIC,
                    ' account and currency columns, so 'FR  ' is exported as 'FR'.
                    p_objField.Add("15", "{fn rtrim(ENT_PAYEUR.CODEPAYS)} AS ENT_PAYEUR_CODEPAYS")
                    p_objField.Add("16", "ENT_PAYEUR.NONRESIDENT AS ENT_PAYEUR_NONRESIDENT")
                    ' Keys 17 and 18 hold a single space rather than a column expression. The same
                    ' holds for 152 below and for 46, 47 and 158 on the payee side, so those key
                    ' numbers still have an entry for these codes.
                    p_objField.Add("17", " ")
                    p_objField.Add("18", " ")
                    p_objField.Add("19", "ENT_PAYEUR.NUM_TEL_TRAVAIL AS ENT_PAYEUR_NUM_TEL_TRAVAIL")
                    p_objField.Add("20", "ENT_PAYEUR.NUM_FAX AS ENT_PAYEUR_NUM_FAX")
                    p_objField.Add("21", "ENT_PAYEUR.EMAILGESCO AS ENT_PAYEUR_EMAILGESCO")
                    p_objField.Add("22", "{fn rtrim(AG_PAYEUR.CODEAGENCE)} AS AG_PAYEUR_CODEAGENCE")
                    p_objField.Add("23", "AG_PAYEUR.TYPE_AUTRE_IDENT AS TYPE_AUTRE_IDENT_PAYEUR")
                    p_objField.Add("24", "AG_PAYEUR.IDAGENCE_OTHER AS AG_PAYEUR_IDAGENCE_OTHER")
                    p_objField.Add("25", "{fn concat ({fn concat (AG_PAYEUR.ADRESSE1,AG_PAYEUR.ADRESSE2)},AG_PAYEUR.ADRESSE3)} AS AG_PAYEUR_ADDRESS")
                    p_objField.Add("26", "AG_PAYEUR.CODEPOSTAL AS AG_PAYEUR_CODEPOSTAL")
                    p_objField.Add("152", " ")
                    ' Key 27 reads AG_PAYEUR.ADRESSE3 alone, the same column that is appended last
                    ' in the concatenated address under 25.
                    p_objField.Add("27", "AG_PAYEUR.ADRESSE3 AS AG_PAYEUR_ADRESSE3")
                    p_objField.Add("155", "AG_PAYEUR.ETAT AS AG_PAYEUR_ETAT")
                    p_objField.Add("28", "{fn rtrim(AG_PAYEUR.CODEPAYS)} AS AG_PAYEUR_CODEPAYS")
                    p_objField.Add("29", "{fn rtrim(AG_PAYEUR.IDBIC)} AS AG_PAYEUR_IDBIC")
                    p_objField.Add("30", "CPTE_PAYEUR.FORMAT_COMPTE AS CPTE_PAYEUR_FORMAT_COMPTE")
                    p_objField.Add("31", "CPTE_PAYEUR.IBAN_KEY AS CPTE_PAYEUR_IBAN_KEY")
                    p_objField.Add("32", "{fn rtrim(CPTE_PAYEUR.COMPTE)} AS CPTE_PAYEUR_COMPTE")
                    p_objField.Add("33", "{fn rtrim(CPTE_PAYEUR.DEVISE)} AS CPTE_PAYEUR_DEVISE")
                    p_objField.Add("34", "AG_PAYEUR.DOMICILIATION AS AG_PAYEUR_DOMICILIATION")
                    p_objField.Add("172", "AG_PAYEUR.IDAGENCE AS AG_PAYEUR_IDAGENCE")

                End If

                ' The payee side splits the same way. Codes 1 and 6 read ENT_PAYE, AG_PAYE and
                ' CPTE_PAYE, and every other code reads BENEF. Code 6 thus takes the beneficiary
                ' from BENEF and the payee from the payee tables, while code 1 takes both parties
                ' from the enterprise tables.
                If p_strTransType = "1" OrElse p_strTransType = "6" Then
                    p_objField.Add("228", "VIR.PAYE")
                    p_objField.Add("38", "ENT_PAYE.ID_ENTREPRISE AS ENT_PAYE_ID_ENTREPRISE")
                    p_objField.Add("39", "ENT_PAYE.TYPE_AUTRE_IDENT AS ENT_PAYE_TYPE_AUTRE_IDENT")
                    p_objField.Add("40", "ENT_PAYE.ID_ENTREPRISE_OTHE AS ENT_PAYE_ID_ENTREPRISE_OTHE")
                    p_objField.Add("41", "{fn concat (ENT_PAYE.ADRESSE1, ENT_PAYE.ADRESSE2)} AS ENT_PAYE_ADRESSE")
                    p_objField.Add("42", "ENT_PAYE.CODE_POSTAL AS ENT_PAYE_CODE_POSTAL")
                    p_objField.Add("156", "ENT_PAYE.REGION AS ENT_PAYE_REGION")
                    p_objField.Add("43", "ENT_PAYE.VILLE AS ENT_PAYE_VILLE")
                    p_objField.Add("157", "ENT_PAYE.ETAT AS ENT_PAYE_ETAT")
                    p_objField.Add("44", "{fn rtrim(ENT_PAYE.CODEPAYS)} AS ENT_PAYE_CODEPAYS")
                    p_objField.Add("45", "ENT_PAYE.NONRESIDENT AS ENT_PAYE_NONRESIDENT")
                    p_objField.Add("46", " ")
                    p_objField.Add("47", " ")
                    p_objField.Add("48", "ENT_PAYE.NUM_TEL_TRAVAIL AS ENT_PAYE_NUM_TEL_TRAVAIL")
                    p_objField.Add("49", "ENT_PAYE.NUM_FAX AS ENT_PAYE_NUM_FAX")
                    p_objField.Add("50", "ENT_PAYE.EMAILGESCO AS ENT_PAYE_EMAILGESCO")
                    p_objField.Add("51", "{fn rtrim(AG_PAYE.CODEAGENCE)} AS AG_PAYE_CODEAGENCE")
                    p_objField.Add("52", "AG_PAYE.TYPE_AUTRE_IDENT AS AG_PAYE_TYPE_AUTRE_IDENT")
                    p_objField.Add("53", "AG_PAYE.IDAGENCE_OTHER AS AG_PAYE_IDAGENCE_OTHER")
                    p_objField.Add("54", "{fn concat (AG_PAYE.ADRESSE1,AG_PAYE.ADRESSE2)} AS AG_PAYE_ADDRESS")
                    p_objField.Add("55", "AG_PAYE.CODEPOSTAL AS AG_PAYE_CODEPOSTAL")
                    p_objField.Add("158", " ")
                    p_objField.Add("56", "AG_PAYE.ADRESSE3 AS AG_PAYE_ADRESSE3")
                    p_objField.Add("159", "AG_PAYE.ETAT AS AG_PAYE_ETAT")
                    p_objField.Add("57", "{fn rtrim(AG_PAYE.CODEPAYS)} AS AG_PAYE_CODEPAYS")
                    p_objField.Add("58", "{fn rtrim(AG_PAYE.IDBIC)} AS AG_PAYE_IDBIC")

                    p_objField.Add("59", "CPTE_PAYE.FORMAT_COMPTE AS CPTE_PAYE_FORMAT_COMPTE")

                    p_objField.Add("60", "CPTE_PAYE.IBAN_KEY AS CPTE_PAYE_IBAN_KEY")
                    p_objField.Add("61", "{fn rtrim(CPTE_PAYE.COMPTE)} AS CPTE_PAYE_COMPTE")
                    p_objField.Add("62", "{fn rtrim(CPTE_PAYE.DEVISE)} AS CPTE_PAYE_DEVISE")
                    p_objField.Add("63", "AG_PAYE.DOMICILIATION AS AG_PAYE_DOMICILIATION")
                    p_objField.Add("173", "AG_PAYE.IDAGENCE AS AG_PAYE_IDAGENCE")

                Else

                    ' Key 37 holds VIR.BENEF_NAME for code 5 and VIR.PAYE for every other code
                    ' reaching this Else, such as 2. Codes 1 and 6 never add key 37.
                    If p_strTransType = "5" Then
                        p_objField.Add("37", "VIR.BENEF_NAME")
                    Else
                        p_objField.Add("37", "VIR.PAYE")
                    End If

                    p_objField.Add("228", "BENEF.BENEF_LABEL")
                    p_objField.Add("38", "BENEF.ID_NATIONAL")
                    p_objField.Add("39", "BENEF.BENEF_ID_OTHER_TYPE")
                    p_objField.Add("40", "BENEF.BENEF_ID_OTHER")
                    p_objField.Add("41", "BENEF.BENEF_ADDRESS")
                    p_objField.Add("42", "BENEF.BENEF_POST_CODE")
                    p_objField.Add("156", "BENEF.BENEF_CODE_PROV")
                    p_objField.Add("43", "BENEF.BENEF_TOWN")
                    p_objField.Add("157", "BENEF.BENEF_STATE")
                    p_objField.Add("44", "BENEF.BENEF_COUNTRY")
                    p_objField.Add("45", "BENEF.BENEF_NON_RESIDENT")
                    p_objField.Add("46", "BENEF.BENEF_INTERLOCUTEUR")
                    p_objField.Add("47", "BENEF.BENEF_SERVICE")
                    p_objField.Add("48", "BENEF.BENEF_TELEPHONE")
                    p_objField.Add("49", "BENEF.BENEF_FAX")
                    p_objField.Add("50", "BENEF.BENEF_EMAIL")
                    p_objField.Add("51", "BENEF.BENEF_BANK_NAME")
                    p_objField.Add("52", "BENEF.BANK_ID_OTHER_TYPE")
                    p_objField.Add("53", "BENEF.BANK_ID_OTHER")
                    p_objField.Add("54", "BENEF.BENEF_BANK_ADDRESS")
                    p_objField.Add("55", "BENEF.BENEF_BANK_POST_CO")
                    p_objField.Add("158", "BENEF.BANK_CODE_PROV")
                    p_objField.Add("56", "BENEF.BENEF_BANK_TOWN")
                    p_objField.Add("159", "BENEF.BANK_STATE")
                    p_objField.Add("57", "BENEF.BENEF_BANK_COUNTRY")
                    p_objField.Add("58", "BENEF.BENEF_BIC_CODE")
                    p_objField.Add("241", "BENEF.BENEF_BIC_CODE1")

                    ' POSTAL_ACCOUNT under 162, like BONIF_CURRENCY under 161 further down, is
                    ' added only for code 2.
                    If p_strTransType = "2" Then
                        p_objField.Add("162", "BENEF.POSTAL_ACCOUNT")
                    End If

                    ' Key 60 that follows repeats the BIC-prefix IBAN rule of keys 221 and 31,
                    ' here for the beneficiary read from BENEF.
                    p_objField.Add("59", "BENEF.BENEF_RIB_TYPE")

                    'changement longueur du Digit BIC Code
                    If Dsn_FiType = 1 Then
                        'MSSQL
                        p_objField.Add("60", "dbo.CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,CASE WHEN BENEF.BENEF_BANK_COUNTRY in ('BG','GI','IE','NL','RO','GB','MT','LV') THEN CASE WHEN len(BENEF.BENEF_BIC_CODE1) >= 4 THEN {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE1,4)},BENEF.BENEF_RIB)} ELSE {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE,4)},BENEF.BENEF_RIB)} END ELSE BENEF.BENEF_RIB END) AS BENEF_IBANKEY")
                    Else
                        'ORACLE
                        p_objField.Add("60", "CALCULCLEIBAN(BENEF.BENEF_BANK_COUNTRY,CASE WHEN BENEF.BENEF_BANK_COUNTRY in ('BG','GI','IE','NL','RO','GB','MT','LV') THEN CASE WHEN length(BENEF.BENEF_BIC_CODE1) >= 4 THEN {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE1,4)},BENEF.BENEF_RIB)} ELSE {fn concat({fn LEFT(BENEF.BENEF_BIC_CODE,4)},BENEF.BENEF_RIB)} END ELSE BENEF.BENEF_RIB END) AS BENEF_IBANKEY")
                    End If

                    p_objField.Add("61", "BENEF.BENEF_RIB")
                    p_objField.Add("62", "BENEF.DEVISE_ACCT")
                    p_objField.Add("63", "BENEF.DOM_ACCT")

                End If

                ' From here on, every transfer code gets the same payment, regulatory, invoice,
                ' remittance and option columns.
                p_objField.Add("65", "VIR.INT_BANK_BIC_CODE")
                p_objField.Add("66", "VIR.COORDONES")
                p_objField.Add("67", "VIR.BANK_INTER_COUNTRY_CODE")
                p_objField.Add("68", "VIR.REFERENCE")
                p_objField.Add("69", "VIR.AMOUNT")
                p_objField.Add("70", "VIR.CURRENCY_AMOUNT")
                p_objField.Add("71", "VIR.MONTANTENDEVT")

                ' Transfer dates are formatted day first: SQL Server style 103, MySQL '%d/%m/%Y'
                ' and Oracle 'DD/MM/YYYY' all give dd/mm/yyyy. This is the reverse of the
                ' month-first mandate dates, and this branch is the only one in the method with a
                ' case for Dsn_FiType 3.
                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("72", "convert(varchar,VIR.OP_DATE,103) AS OP_DATE")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("72", "DATE_FORMAT(VIR.OP_DATE, '%d/%m/%Y') AS OP_DATE")
                Else
                    'ORACLE
                    p_objField.Add("72", "TO_CHAR(VIR.OP_DATE, 'DD/MM/YYYY') AS OP_DATE")
                End If

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("230", "convert(varchar,VIR.VAL_DATE,103) AS VAL_DATE")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("230", "DATE_FORMAT(VIR.VAL_DATE, '%d/%m/%Y') AS VAL_DATE")
                Else
                    'ORACLE
                    p_objField.Add("230", "TO_CHAR(VIR.VAL_DATE, 'DD/MM/YYYY') AS VAL_DATE")
                End If

                p_objField.Add("73", "VIR.FINALITY")
                p_objField.Add("174", "VIR.FIRSTPRESENTATIONDAY")
                p_objField.Add("74", "VIR.MOTIF")
                p_objField.Add("75", "VIR.IMP_FRAIS")
                p_objField.Add("76", "VIR.FRAIS_ACCOUNT")
                p_objField.Add("77", "VIR.REG_MODE")
                p_objField.Add("78", "VIR.BENEF_LETCHQ")
                p_objField.Add("79", "VIR.ACHAT_PREALABLE")
                p_objField.Add("80", "VIR.REF_CONTRACTCHANGE")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("81", "convert(varchar,VIR.DATE_ACHAT,103) AS DATE_ACHAT")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("81", "DATE_FORMAT(VIR.DATE_ACHAT, '%d/%m/%Y') AS DATE_ACHAT")
                Else
                    'ORACLE
                    p_objField.Add("81", "TO_CHAR(VIR.DATE_ACHAT, 'DD/MM/YYYY') AS DATE_ACHAT")
                End If


                p_objField.Add("82", "VIR.TAUX_CHANGE")
                p_objField.Add("83", "VIR.NBR_FACTURE")
                p_objField.Add("84", "VIR.INVOICEREF")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("85", "convert(varchar,VIR.INVOICEDATE,103) AS INVOICEDATE")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("85", "DATE_FORMAT(VIR.INVOICEDATE, '%d/%m/%Y') AS INVOICEDATE")
                Else
                    'Oracle
                    p_objField.Add("85", "TO_CHAR(VIR.INVOICEDATE, 'DD/MM/YYYY') AS INVOICEDATE")
                End If

                p_objField.Add("86", "VIR.AMOUNTPAID")
                p_objField.Add("87", "VIR.ORIGINAMOUNT")
                p_objField.Add("88", "VIR.DISCOUNTAMOUNT")
                p_objField.Add("234", "VIR.INVOICEDETAIL")
                ' Keys 89 and 90 hold a single space for every transfer code.
                p_objField.Add("89", " ")
                p_objField.Add("90", " ")

                If p_strTransType = "2" Then
                    p_objField.Add("161", "VIR.BONIF_CURRENCY")
                End If

                p_objField.Add("91", "VIR.ALERTBENEF")
                p_objField.Add("92", "VIR.ALERTBENEFMODE")
                p_objField.Add("93", "VIR.ALERTBENEFWITH")
                p_objField.Add("94", "VIR.ALERTBENEFBQ")
                p_objField.Add("95", "VIR.ALERTBENEFBQMODE")
                p_objField.Add("96", "VIR.ALERTBENEFBQWITH")
                p_objField.Add("97", "VIR.REGCONTRAT")
                p_objField.Add("98", "VIR.REGEXCLUSIF")
                p_objField.Add("99", "VIR.IDNECBENEF")
                p_objField.Add("100", "VIR.REGINCONTRAT")
                p_objField.Add("101", "VIR.PAYACOMPENS")
                p_objField.Add("102", "VIR.EXECPRIORIT")
                p_objField.Add("103", "VIR.EXECRTGS")

                p_objField.Add("104", "VIR.INSTBILAT")
                p_objField.Add("105", "VIR.INDIC_PAIEMENT")
                p_objField.Add("106", "VIR.ACTION_PAIEMENT")
                p_objField.Add("107", "VIR.INDEX_VCC")
                p_objField.Add("108", "VIR.MARGE")
                p_objField.Add("109", "VIR.TEXTELIBRE AS FINAN_TXT")

                ' The value for key 110 is twelve select items separated by commas, not one
                ' expression. MOTIF_ECO1 is replaced by ECO_MOTIF when it is NULL or empty, and
                ' MOTIF_ECO2 to MOTIF_ECO12 follow unchanged. The value has to be pasted as is,
                ' and one key does not mean one result column.
                p_objField.Add("110", "CASE WHEN VIR.MOTIF_ECO1 is null or VIR.MOTIF_ECO1='' THEN VIR.ECO_MOTIF ELSE VIR.MOTIF_ECO1 END AS MOTIF_ECO1,VIR.MOTIF_ECO2,VIR.MOTIF_ECO3,VIR.MOTIF_ECO4,VIR.MOTIF_ECO5,VIR.MOTIF_ECO6,VIR.MOTIF_ECO7,VIR.MOTIF_ECO8,VIR.MOTIF_ECO9,VIR.MOTIF_ECO10,VIR.MOTIF_ECO11,VIR.MOTIF_ECO12")

                ' Key 111 likewise expands to twelve columns, AMOUNT1 to AMOUNT12.
                p_objField.Add("111", "VIR.AMOUNT1,VIR.AMOUNT2,VIR.AMOUNT3,VIR.AMOUNT4,VIR.AMOUNT5,VIR.AMOUNT6,VIR.AMOUNT7,VIR.AMOUNT8,VIR.AMOUNT9,VIR.AMOUNT10,VIR.AMOUNT11,VIR.AMOUNT12")


                ' Key 112 expands to twelve formatted date columns, DATE1 to DATE12. Each follows
                ' the day-first rule and is aliased back to its own name, so the result keeps the
                ' column names.
                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("112", "convert(varchar,VIR.DATE1,103) AS DATE1,convert(varchar,VIR.DATE2,103) " & _
                           "AS DATE2," & _
                           "convert(varchar,VIR.DATE3,103) AS DATE3," & _
                           "convert(varchar,VIR.DATE4,103) AS DATE4," & _
                           "convert(varchar,VIR.DATE5,103) AS DATE5," & _
                           "convert(varchar,VIR.DATE6,103) AS DATE6," & _
                           "convert(varchar,VIR.DATE7,103) AS DATE7," & _
                           "convert(varchar,VIR.DATE8,103) AS DATE8," & _
                           "convert(varchar,VIR.DATE9,103) AS DATE9," & _
                           "convert(varchar,VIR.DATE10,103) AS DATE10," & _
                           "convert(varchar,VIR.DATE11,103) AS DATE11," & _
                           "convert(varchar,VIR.DATE12,103) AS DATE12")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("112", "DATE_FORMAT(VIR.DATE1, '%d/%m/%Y') AS DATE1," &
                "DATE_FORMAT(VIR.DATE2, '%d/%m/%Y') AS DATE2," &
                "DATE_FORMAT(VIR.DATE3, '%d/%m/%Y') AS DATE3," &
                "DATE_FORMAT(VIR.DATE4, '%d/%m/%Y') AS DATE4," &
                "DATE_FORMAT(VIR.DATE5, '%d/%m/%Y') AS DATE5," &
                "DATE_FORMAT(VIR.DATE6, '%d/%m/%Y') AS DATE6," &
                "DATE_FORMAT(VIR.DATE7, '%d/%m/%Y') AS DATE7," &
                "DATE_FORMAT(VIR.DATE8, '%d/%m/%Y') AS DATE8," &
                "DATE_FORMAT(VIR.DATE9, '%d/%m/%Y') AS DATE9," &
                "DATE_FORMAT(VIR.DATE10, '%d/%m/%Y') AS DATE10," &
                "DATE_FORMAT(VIR.DATE11, '%d/%m/%Y') AS DATE11," &
                "DATE_FORMAT(VIR.DATE12, '%d/%m/%Y') AS DATE12")
                Else
                    'ORACLE
                    p_objField.Add("112", "TO_CHAR(VIR.DATE1, 'DD/MM/YYYY') AS DATE1," &
                "TO_CHAR(VIR.DATE2, 'DD/MM/YYYY') AS DATE2," &
                "TO_CHAR(VIR.DATE3, 'DD/MM/YYYY') AS DATE3," &
                "TO_CHAR(VIR.DATE4, 'DD/MM/YYYY') AS DATE4," &
                "TO_CHAR(VIR.DATE5, 'DD/MM/YYYY') AS DATE5," &
                "TO_CHAR(VIR.DATE6, 'DD/MM/YYYY') AS DATE6," &
                "TO_CHAR(VIR.DATE7, 'DD/MM/YYYY') AS DATE7," &
                "TO_CHAR(VIR.DATE8, 'DD/MM/YYYY') AS DATE8," &
                "TO_CHAR(VIR.DATE9, 'DD/MM/YYYY') AS DATE9," &
                "TO_CHAR(VIR.DATE10, 'DD/MM/YYYY') AS DATE10," &
                "TO_CHAR(VIR.DATE11, 'DD/MM/YYYY') AS DATE11," &
                "TO_CHAR(VIR.DATE12, 'DD/MM/YYYY') AS DATE12")
                End If


                p_objField.Add("113", "VIR.COUNTRY")
                p_objField.Add("114", "VIR.ID_LZB")
                p_objField.Add("115", "VIR.BRANCH_ID_LZB")
                p_objField.Add("116", "VIR.PAYOR_ID_LZB")
                p_objField.Add("117", "VIR.BUY_TEXT")
                p_objField.Add("118", "VIR.BUY_CODE")
                p_objField.Add("119", "VIR.BUY_COUNTRY_CODE")
                p_objField.Add("120", "VIR.BUY_AMOUNT")
                p_objField.Add("121", "VIR.SELL_TEXT")
                p_objField.Add("122", "VIR.SELL_CODE")
                p_objField.Add("123", "VIR.SELL_COUNTRY_CODE")
                p_objField.Add("124", "VIR.SELL_AMOUNT")
                p_objField.Add("160", "VIR.SELL_PLACE")
                p_objField.Add("125", "VIR.STOCKING_PLACE")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("126", "convert(varchar,VIR.EXPIRATION_DATE,103) AS EXPIRATION_DATE")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("126", "DATE_FORMAT(VIR.EXPIRATION_DATE, '%d/%m/%Y') AS EXPIRATION_DATE")
                Else
                    'ORACLE
                    p_objField.Add("126", "TO_CHAR(VIR.EXPIRATION_DATE, 'DD/MM/YYYY') AS EXPIRATION_DATE")
                End If

                p_objField.Add("127", "VIR.ACTION_TYPE")
                p_objField.Add("128", "VIR.ACTION_CODE")
                p_objField.Add("129", "VIR.CAPITAL_ORIG_COUNTRY")
                p_objField.Add("130", "VIR.CAPITAL_DEST_COUNTRY")
                p_objField.Add("131", "VIR.PRODUCT_CODE")
                p_objField.Add("132", "VIR.DNB_TRADING_TRANSIT_CODE")
                p_objField.Add("133", "VIR.DNB_RECORD_NUMBER_CODE")
                p_objField.Add("134", "VIR.DNB_GOODS_TRANSIT_CODE")
                p_objField.Add("135", "VIR.TEXTELIBRE AS DECLA_TXT")
                ' Keys 136 to 145, 231 to 233, 247, 248 and 185 read FACT_VIRCOM, so any query
                ' using this transfer set has to name that table.
                p_objField.Add("136", "FACT_VIRCOM.TYPE")
                p_objField.Add("231", "FACT_VIRCOM.TYPE_XML")
                p_objField.Add("232", "FACT_VIRCOM.TYPEPAYE_XML")
                p_objField.Add("137", "FACT_VIRCOM.LIBELLE")
                p_objField.Add("138", "FACT_VIRCOM.SIGNE")
                p_objField.Add("139", "FACT_VIRCOM.REFINTERNE")
                p_objField.Add("140", "FACT_VIRCOM.REFBENEF")


                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("141", "convert(varchar,FACT_VIRCOM.DATESAIS,103) AS DATESAIS")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("141", "DATE_FORMAT(FACT_VIRCOM.DATESAIS, '%d/%m/%Y') AS DATESAIS")
                Else
                    'ORACLE
                    p_objField.Add("141", "TO_CHAR(FACT_VIRCOM.DATESAIS, 'DD/MM/YYYY') AS DATESAIS")
                End If

                p_objField.Add("142", "FACT_VIRCOM.MONTANTPAYE")
                p_objField.Add("143", "FACT_VIRCOM.MONTANTFACTURE")

                ' GAP is the invoiced amount minus the amount paid, so 100 invoiced and 60 paid
                ' give 40. A NULL in either column gives NULL.
                p_objField.Add("144", "(FACT_VIRCOM.MONTANTFACTURE - FACT_VIRCOM.MONTANTPAYE) AS GAP")

                p_objField.Add("145", "FACT_VIRCOM.JUSTIFICATION")
                p_objField.Add("233", "FACT_VIRCOM.ADD_INFO")
                p_objField.Add("247", "FACT_VIRCOM.NUMDOC")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("248", "convert(varchar,FACT_VIRCOM.DATEECH,103) AS DATEECH")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("248", "DATE_FORMAT(FACT_VIRCOM.DATEECH, '%d/%m/%Y') AS DATEECH")
                Else
                    'ORACLE
                    p_objField.Add("248", "TO_CHAR(FACT_VIRCOM.DATEECH, 'DD/MM/YYYY') AS DATEECH")
                End If

                ' REMISE columns 146 to 148 follow. The remittance creation timestamp is formatted
                ' day first like the other transfer dates, which keeps only the date and drops the
                ' time.
                p_objField.Add("146", "REMISE.IDREMISE")
                p_objField.Add("147", "REMISE.LIB_REMISE")

                If Dsn_FiType = 1 Then
                    'MSSQL
                    p_objField.Add("148", "convert(varchar,REMISE.DATE_TIME_CREAT,103) AS DATE_TIME_CREAT")
                ElseIf Dsn_FiType = 3 Then
                    'MySQL
                    p_objField.Add("148", "DATE_FORMAT(REMISE.DATE_TIME_CREAT, '%d/%m/%Y') AS DATE_TIME_CREAT")
                Else
                    'ORACLE
                    p_objField.Add("148", "TO_CHAR(REMISE.DATE_TIME_CREAT, 'DD/MM/YYYY') AS DATE_TIME_CREAT")
                End If

                ' Keys 149 to 151 re-read VIR.AMOUNT, CURRENCY_AMOUNT and IDTRSVIR under the
                ' aliases TOTAL, REMI_CURRENCY and NUM, so those columns appear twice in the
                ' result under different names.
                p_objField.Add("149", "VIR.AMOUNT AS TOTAL")
                p_objField.Add("150", "VIR.CURRENCY_AMOUNT AS REMI_CURRENCY")
                p_objField.Add("151", "VIR.IDTRSVIR AS NUM")
                p_objField.Add("163", "VIR.PRESENTATION_AGENCE")
                ' VIR.TEXTELIBRE is selected a third time here. The aliases FINAN_TXT (109),
                ' DECLA_TXT (135) and TRANSFER_TXT keep the three copies apart, so each entry
                ' needs its AS name.
                p_objField.Add("169", "VIR.TEXTELIBRE AS TRANSFER_TXT")
                p_objField.Add("177", "VIR.REFERENCE_BENEF")
                p_objField.Add("170", "VIR.IMPAID_CODE")
                p_objField.Add("171", "VIR.IMPAID_REF")
                p_objField.Add("178", "VIR.PAYMENT_CCC")
                p_objField.Add("179", "VIR.GOODS_BUY")
                p_objField.Add("180", "VIR.NIF")
                p_objField.Add("181", "VIR.NOF")
                p_objField.Add("182", "VIR.ISIN")
                p_objField.Add("183", "VIR.SUBMISSIONCODE")
                p_objField.Add("184", "VIR.PAYMENTNUMBER")
                p_objField.Add("185", "FACT_VIRCOM.CURRENCY_AMOUNT")

                p_objField.Add("235", "VIR.AVP_REF")
                p_objField.Add("236", "VIR.AVP_MISD_TYPE")
                p_objField.Add("237", "VIR.AVP_MISD_TEXT")
                p_objField.Add("238", "VIR.AVP_MISD_NAME")

                ' The two AVP address lines are joined with no separator into AVP_MISD_ADDR.
                p_objField.Add("239", "{fn concat (VIR.AVP_MISD_ADDR1, VIR.AVP_MISD_ADDR2)} AS AVP_MISD_ADDR")

                p_objField.Add("240", "VIR.AVP_MISD_ISOPAYS")

                ' Keys 244 to 246 close the transfer set. Key numbers in this branch are not in
                ' order (176 follows 5, and 249 exists only for code 6), and a Hashtable keeps no
                ' insertion order, so readers must look entries up by key.
                p_objField.Add("244", "VIR.DOCREF")
                p_objField.Add("245", "VIR.STATUS_TVA")
                p_objField.Add("246", "VIR.AMOUNT_TVA")

            End If

        Catch ex As Exception

            ' On the first failure WriteStackTrace is false, so the message is sent with the stack
            ' trace wrapped in <!-- -->. The flag is set before raising, so every later failure
            ' sends only the message while the flag stays true; this method never resets it.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                RaiseComException("[9003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                ' Both paths prefix the message with [9003], so the caller sees that tag for every
                ' caught exception, a duplicate key included.
                RaiseComException("[9003]" & ex.Message)
            End If


        End Try

    End Sub


#End Region


End Class
