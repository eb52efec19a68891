' Builds the intermediate XML exchange file for one export request. It writes a <data> root whose
' <conf> block holds the run date, the user's full name, the filter name, the transaction type and
' an optional <mandat/> or <remise/> marker, then passes the writer to m_RunRequest and closes the
' root. Before that call it opens an ADODB connection on Dsn_Fi, starts a transaction and turns
' the request values into three pieces of SQL text. These are the field and order lists from
' m_GetExpField, and a string of " AND ..." predicates chosen by TYPETRANS, built from filter
' helpers, lists normalised by m_ToNumericList and day windows whose syntax follows Dsn_FiType.
' The transaction is rolled back once m_RunRequest returns, so nothing done on the connection is
' committed. Any exception goes through FreeDbContext, closes the file and is raised again through
' RaiseComException with a [9000] prefix.
Option Explicit On

Imports System.IO
Imports ADODB
Imports System.Text
Imports Sage.fcs.client

Partial Public Class ImplEXP
    Inherits ZALDALIN.BASE


    ''**************************************************************
    ''* Fonction : ImplGenIntermediateFile
    ''* Objet    : Génération du fichier d'échange intermédiaire
    ''* Resultat : 
    ''*
    ''* p_strXmlFile : Le nom du fichier  xml intermediaire. Il a été donné
    ''*                en argument de l'application puis repris dans la COM
    ''*                BSEXPORT.
    ''* p_oValues : Hashtable de la requete d'export.
    ''*
    ''* - Efface le fichier si il existe
    ''* - Demande le traitement de la requete
    ''*
    ''**************************************************************  
    Public Sub ImplGenIntermediateFile(ByVal p_strXmlFile As String, ByRef p_oValues As REQUESTDATA)

        ' Opened on Dsn_Fi with a client-side cursor and used only within this call. It is closed
        ' at the end of the Try on success, or handed to FreeDbContext on failure.
        Dim Cnn As New ADODB.Connection
        ' A single command object is shared by m_GetExpField, the filter helpers and m_RunRequest.
        ' InitCommand prepares it before any connection exists, and it is bound to Cnn only after
        ' InitConnection has run.
        Dim MyCmd As New ADODB.Command

        ' m_GetExpField fills this table and m_RunRequest reads it, so both must receive this same
        ' instance. 200 is only the initial capacity; the table grows past it.
        Dim MyHashTable As New Hashtable(200)

        'liste des champs
        Dim lstFields As New System.Text.StringBuilder("", 2048)
        ' Companion to lstFields: m_GetExpField writes the ordering columns here and m_RunRequest
        ' receives them as plain text. 2048 is a starting capacity, not a limit.
        Dim lstOrderFields As New System.Text.StringBuilder("", 2048)
        ' Collects the WHERE predicates. Each fragment this method appends starts with " AND ", so
        ' fragments can be chained in any order, and the whole string goes to m_RunRequest as
        ' text.
        Dim lstJoins As New System.Text.StringBuilder("", 2048)
        ' Holds the subquery templates keyed "700" and "711" that FormatRequestWithException
        ' receives. It stays empty for every transaction type except 3001, -3 and 3002.
        Dim myhtJoins As New Hashtable(2)

        'Ecriture du fichier
        Dim hwdXmlFile As System.IO.StreamWriter = Nothing

        ' Stays 0 until BeginTrans returns. Its value tells FreeDbContext in the Catch whether a
        ' transaction was opened before the failure.
        Dim lTrans As Integer

        ' File creation, connection setup, SQL building and row output share one Try. A failure at
        ' any of these steps goes through the same cleanup and the same [9000] report.
        Try

            ' Creation et ouverture du fichier intermediaire XML
            hwdXmlFile = File.CreateText(p_strXmlFile)
            ' File.CreateText replaces any existing file and writes UTF-8, which matches the
            ' encoding declared in this prolog. Nothing written in this method adds a line break,
            ' so the header and the conf block form one continuous run of text.
            hwdXmlFile.Write("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
            ' The <conf> block is opened and closed before any database work. It therefore comes
            ' ahead of whatever m_RunRequest writes inside <data>.
            hwdXmlFile.Write("<data><conf>")
            '' Ecriture des Text [5/6/7]
            hwdXmlFile.Write("<text i=""5""><![CDATA[")
            ' In a .NET custom format, "/" stands for the current culture's date separator. The
            ' text is yyyy/MM/dd only where that separator is a slash; a culture that uses "."
            ' gives yyyy.MM.dd.
            hwdXmlFile.Write(System.DateTime.Now.ToString("yyyy/MM/dd"))
            hwdXmlFile.Write("]]></text>")
            hwdXmlFile.Write("<text i=""6""><![CDATA[")
            ' Inside CDATA the user name needs no XML escaping of characters such as < or &.
            hwdXmlFile.Write(FullUser_Name)
            hwdXmlFile.Write("]]></text>")
            ' A missing FILTERNAME still produces an empty <text i="7"> element. On the normal
            ' path, text elements 5, 6 and 7 are therefore all present in <conf>.
            If p_oValues("FILTERNAME") Is Nothing Then
                hwdXmlFile.Write("<text i=""7""><![CDATA[]]></text>")
            Else
                hwdXmlFile.Write("<text i=""7""><![CDATA[")
                ' The filter name is written through ToString, whatever type the request stored it
                ' as.
                hwdXmlFile.Write(p_oValues("FILTERNAME").ToString)
                hwdXmlFile.Write("]]></text>")
            End If
            ' A missing TYPETRANS gives an empty <transtype> element. A value that is present is
            ' written as its ToString text.
            If p_oValues("TYPETRANS") Is Nothing Then
                hwdXmlFile.Write("<transtype><![CDATA[]]></transtype>")
            Else
                hwdXmlFile.Write("<transtype><![CDATA[")
                hwdXmlFile.Write(p_oValues("TYPETRANS").ToString)
                hwdXmlFile.Write("]]></transtype>")
                ' Type "7" switches the member table names to ORDERPAYDATA and ORDERPAYSTATUS. The
                ' DATES subquery further down reads m_strStatusTab. Nothing in this method sets
                ' either name back, so both keep these values on the instance afterwards.
                If String.Compare(p_oValues("TYPETRANS").ToString, "7") = 0 Then
                    m_strVirTab = "ORDERPAYDATA"
                    m_strStatusTab = "ORDERPAYSTATUS"
                End If
            End If
            ''  Choix de l'export
            If String.Compare(p_oValues("TYPETRANS").ToString, "20") = 0 Then
                hwdXmlFile.Write("<mandat/>")
            ElseIf Not p_oValues("typetransact") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("typetransact").ToString.Trim) Then
                ' Both the typetransact key and its trimmed text must be present; a value of only
                ' spaces counts as absent.
                hwdXmlFile.Write("<remise/>")
            End If
            ' Fin de l'ecriture de la balise conf
            hwdXmlFile.Write("</conf>")
            'redéfini le commandtamp command
            InitCommand(MyCmd, True)
            ' Ouverture de la connection BD-F
            Cnn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
            '' Read Uncommited
            If Dsn_FiType = 1 Then
                ' ADO applies IsolationLevel when BeginTrans is called. Setting it here, before
                ' Open, makes the export transaction read uncommitted when Dsn_FiType is 1; other
                ' types keep the provider default.
                Cnn.IsolationLevel = IsolationLevelEnum.adXactReadUncommitted
            End If
            ' CursorLocation is set before Open so the connection works with client-side cursors.
            ' InitConnection then receives the open connection, and only after that is the
            ' connection attached to MyCmd and the transaction begun.
            Cnn.Open(Dsn_Fi)
            'Redéfinition de la connection 
            InitConnection(Cnn)
            'Association de la connexion avec la commande (depuis la connection)
            MyCmd.ActiveConnection = Cnn
            ' Debut de la transaction
            lTrans = Cnn.BeginTrans()

            'Récupère la chaine de colonnes selon le type de transaction
            If p_oValues("model") Is Nothing Then
                ' With no "model" entry, m_GetExpField receives an empty model name. The same
                ' builders, table, command and request values are passed either way.
                m_GetExpField("", lstFields, lstOrderFields, MyHashTable, MyCmd, p_oValues)
            Else
                ' m_GetExpField gets the model name, the request values and the connected command.
                ' From these it writes the column list, the order list and the lookup table that
                ' m_RunRequest uses later.
                m_GetExpField(p_oValues("model").ToString, lstFields, lstOrderFields, MyHashTable, MyCmd, p_oValues)
            End If

            'Gestion des filtres
            If Not p_oValues("filter") Is Nothing Then
                ' Types 3001 and -3 call FormatRequestWithException with two subquery templates
                ' instead of calling m_GetFilterConstraint. In both templates the *$*EXCEPT*$*
                ' marker is left in the text for FormatRequestWithException to handle.
                If String.Compare(p_oValues("TYPETRANS").ToString, "3001") = 0 OrElse String.Compare(p_oValues("TYPETRANS").ToString, "-3") = 0 Then
                    ' Template "700" keeps MDTMASTER rows whose IDMANDAT is linked through
                    ' MDTEGRPMDT to a group of the current entity that the current user belongs
                    ' to. Single quotes in Entity_Name and User_Name are doubled so each name
                    ' stays inside its SQL literal: A'B becomes 'A''B'.
                    myhtJoins.Add("700", "MDTMASTER.IDMANDAT IN (SELECT MDTEGRPMDT.IDMANDAT FROM MDTEGRPMDT,MDTEGRP,MDTEGRPUSR " &
                                         "WHERE MDTEGRPUSR.IDGRP = MDTEGRP.IDGRP AND " &
                                         "MDTEGRPMDT.IDGRP = MDTEGRP.IDGRP AND " &
                                         "MDTEGRP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND " &
                                         "MDTEGRPUSR.VUNAME = '" & Replace(User_Name, "'", "''") & "' " &
                                         " AND *$*EXCEPT*$*)") 'DFE 3774 Reset subjects sync date
                    ' Template "711" takes, for each IDMANDAT, the latest DATE_TIME_CREA among
                    ' MDTMASTERHST rows for the entity with ID_ACTION 1, 2, 15 or 16 and STATUS 0
                    ' or 3. The outer WHERE after the derived table is just the marker.
                    myhtJoins.Add("711", "MDTMASTER.IDMANDAT IN (SELECT MDTMASTERHST.IDMANDAT FROM (select max(DATE_TIME_CREA) AS DATE_TIME_CREA,IDMANDAT " &
                                             "from MDTMASTERHST " &
                                             "WHERE VPNAME='" & Replace(Entity_Name, "'", "''") & "' AND (ID_ACTION = 1 OR ID_ACTION = 2 OR ID_ACTION = 15 OR ID_ACTION = 16) AND (STATUS = 0 OR STATUS = 3) " &
                                             "GROUP BY IDMANDAT) MDTMASTERHST WHERE *$*EXCEPT*$*)") 'DFE 3774 Mandates sync data connector
                    ' The filter value is passed on as a numeric id. An empty string becomes 0,
                    ' and text that CInt cannot convert throws and ends in the [9000] report.
                    MyBase.FormatRequestWithException(MyCmd, If(String.IsNullOrEmpty(p_oValues("filter").ToString()), 0, CInt(p_oValues("filter").ToString())), lstJoins, myhtJoins)
                ElseIf String.Compare(p_oValues("TYPETRANS").ToString, "3002") = 0 Then
                    ' Type 3002 builds the same two templates, differing only in the spacing
                    ' before the marker. Its result is then wrapped below.
                    myhtJoins.Add("700", "MDTMASTER.IDMANDAT IN (SELECT MDTEGRPMDT.IDMANDAT FROM MDTEGRPMDT,MDTEGRP,MDTEGRPUSR " &
                                         "WHERE MDTEGRPUSR.IDGRP = MDTEGRP.IDGRP AND " &
                                         "MDTEGRPMDT.IDGRP = MDTEGRP.IDGRP AND " &
                                         "MDTEGRP.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' AND " &
                                         "MDTEGRPUSR.VUNAME = '" & Replace(User_Name, "'", "''") & "'  AND *$*EXCEPT*$*)") 'DFE 3774 Reset subjects sync date
                    myhtJoins.Add("711", "MDTMASTER.IDMANDAT IN (SELECT MDTMASTERHST.IDMANDAT FROM (select max(DATE_TIME_CREA) AS DATE_TIME_CREA,IDMANDAT " &
                                             "from MDTMASTERHST " &
                                             "WHERE VPNAME='" & Replace(Entity_Name, "'", "''") & "' AND (ID_ACTION = 1 OR ID_ACTION = 2 OR ID_ACTION = 15 OR ID_ACTION = 16) AND (STATUS = 0 OR STATUS = 3) " &
                                             "GROUP BY IDMANDAT) MDTMASTERHST WHERE *$*EXCEPT*$*)") 'DFE 3774 Mandates sync data connector
                    ' This is the same call as for 3001 and -3. Its output goes into lstJoins,
                    ' which is still empty at this point.
                    MyBase.FormatRequestWithException(MyCmd, If(String.IsNullOrEmpty(p_oValues("filter").ToString()), 0, CInt(p_oValues("filter").ToString())), lstJoins, myhtJoins)
                    ' lstJoins was empty before the call, so inserting at position 0 and appending
                    ' ")" wraps exactly the filter output in a subquery over the entity's
                    ' MDTMASTER rows. Output " AND X" becomes " AND MDTEUTILSDD.IDMANDAT IN
                    ' (SELECT MDTMASTER.IDMANDAT FROM MDTMASTER WHERE MDTMASTER.VPNAME = 'E'  AND
                    ' X)".
                    lstJoins.Insert(0, " AND MDTEUTILSDD.IDMANDAT IN (SELECT MDTMASTER.IDMANDAT FROM MDTMASTER WHERE MDTMASTER.VPNAME = '" & Replace(Entity_Name, "'", "''") & "' ")
                    ' This parenthesis closes the IN ( opened by the insert above. The two must
                    ' stay paired.
                    lstJoins.Append(")")
                Else
                    ' Every other type passes the raw filter string to m_GetFilterConstraint,
                    ' which appends its constraint to lstJoins and is also given MyCmd.
                    m_GetFilterConstraint(p_oValues("filter").ToString(), lstJoins, MyCmd)
                End If
            End If
            ' The status, date and batch criteria below are skipped for types "0" and "-5". Type
            ' 3002 also gets no further criteria, because it matches none of the inner branches.
            If String.Compare(p_oValues("TYPETRANS").ToString, "0") <> 0 AndAlso String.Compare(p_oValues("TYPETRANS").ToString, "-5") <> 0 Then
                ' Types 20 and -2 filter the MANDAT table and its MANDATHST history, where the
                ' action column is named IDACTION.
                If String.Compare(p_oValues("TYPETRANS").ToString, "20") = 0 OrElse String.Compare(p_oValues("TYPETRANS").ToString, "-2") = 0 Then
                    ' MDTES is a comma-separated list of statuses. m_ToNumericList rewrites it as
                    ' plain integers, so "0, 3" gives " AND MANDAT.STATUS in(0,3)", and any
                    ' non-numeric item throws.
                    If Not p_oValues("MDTES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTES").ToString()) Then 'DFE 2645
                        lstJoins.Append(" AND MANDAT.STATUS in(")
                        lstJoins.Append(m_ToNumericList(p_oValues("MDTES")))
                        lstJoins.Append(")")
                    End If
                    If Not p_oValues("MDTEDATECREA") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTEDATECREA").ToString()) Then 'DFE 2645
                        ' The value is a signed day count relative to today. Negative looks back,
                        ' positive looks ahead, and zero means today only. A value CInt cannot
                        ' convert throws.
                        Dim iNbDays As Integer = CInt(p_oValues("MDTEDATECREA"))
                        ' Each of the three Dsn_FiType branches builds the same window in a
                        ' different SQL date syntax. Type 2 compares trunc() dates against
                        ' trunc(SYSDATE).
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                ' Example: -7 keeps creation dates from seven days ago through
                                ' today, both ends included. Math.Abs drops the sign because the
                                ' sign already chose subtraction.
                                lstJoins.Append(" AND trunc(MANDAT.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MANDAT.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                ' Example: 3 keeps creation dates from today through three days
                                ' ahead. trunc removes the time of day, so both ends count whole
                                ' days.
                                lstJoins.Append(" AND trunc(MANDAT.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MANDAT.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                ' Zero keeps only mandates created today, compared on the date
                                ' part alone.
                                lstJoins.Append(" AND trunc(MANDAT.DATE_TIME_CREA) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                ' Type 3 casts the timestamp to DATE and compares it with
                                ' CURRENT_DATE, adding or subtracting the day count as a plain
                                ' integer.
                                lstJoins.Append(" AND cast(MANDAT.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MANDAT.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                ' Example: -7 here appends " >= CURRENT_DATE - 7", the lower edge
                                ' of the window.
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(MANDAT.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MANDAT.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(MANDAT.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                ' The remaining types drop the time of day by casting the datetime
                                ' to float and flooring it. getdate() gets the same treatment, so
                                ' day is compared with day.
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MANDAT.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MANDAT.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                ' Example: -7 appends " - 7" after the floored getdate(), which
                                ' moves the lower bound back seven days.
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MANDAT.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MANDAT.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MANDAT.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                    End If
                    If Not p_oValues("MDTEDATES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTEDATES").ToString()) Then 'DFE 2645
                        ' MDTEDATES uses the same signed day convention, but it tests the date of
                        ' a history row instead of the mandate's own creation date.
                        Dim iNbDays As Integer = CInt(p_oValues("MDTEDATES"))
                        ' The EXISTS subquery requires a MANDATHST row for this mandate with
                        ' IDACTION other than 20 and with the mandate's current STATUS. The
                        ' parenthesis opened here stays open so the date window below is placed
                        ' inside the subquery.
                        lstJoins.Append(" AND EXISTS ( SELECT MDTEHST.IDMANDATHST FROM MANDATHST MDTEHST WHERE MDTEHST.IDACTION <> 20 AND " &
                            "MDTEHST.IDMANDAT = MANDAT.IDMANDAT AND MDTEHST.STATUS = MANDAT.STATUS ")
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                ' Inside the subquery the window is tested on
                                ' MDTEHST.DATE_TIME_CREA, the date of the history row.
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                        ' Closes the EXISTS opened above. It must come after the date condition,
                        ' whichever Dsn_FiType branch wrote it.
                        lstJoins.Append(")")
                    End If
                    If Not p_oValues("MDTEAMD") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTEAMD").ToString()) Then ' DFE 2645
                        Dim iNbDays As Integer = CInt(p_oValues("MDTEAMD"))
                        ' MDTEAMD keeps mandates that have at least one MANDATHST row with
                        ' IDACTION 1 or 2 and STATUS 0 or 3 whose date falls in the signed day
                        ' window.
                        lstJoins.Append(" AND EXISTS ( SELECT MDTEHST.IDMANDATHST " &
                                                     "FROM MANDATHST MDTEHST " &
                                                     "WHERE MDTEHST.IDMANDAT = MANDAT.IDMANDAT " &
                                                            "AND MDTEHST.IDACTION IN (1,2) " &
                                                            "AND MDTEHST.STATUS IN (0,3)")
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                        ' Closes the MDTEAMD EXISTS subquery once its date window has been
                        ' appended.
                        lstJoins.Append(")")
                    End If
                ElseIf String.Compare(p_oValues("TYPETRANS").ToString, "3000") = 0 OrElse String.Compare(p_oValues("TYPETRANS").ToString, "-4") = 0 Then
                    'rien à gérer (bug DFE 2645 : tous les liens disparaissaient)
                ElseIf String.Compare(p_oValues("TYPETRANS").ToString, "3001") = 0 OrElse String.Compare(p_oValues("TYPETRANS").ToString, "-3") = 0 Then
                    ' Types 3001 and -3 apply the same three criteria as types 20 and -2, but
                    ' against MDTMASTER and MDTMASTERHST.
                    If Not p_oValues("MDTES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTES").ToString()) Then 'DFE 2645
                        lstJoins.Append(" AND MDTMASTER.STATUS in(")
                        lstJoins.Append(m_ToNumericList(p_oValues("MDTES")))
                        lstJoins.Append(")")
                    End If
                    If Not p_oValues("MDTEDATECREA") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTEDATECREA").ToString()) Then 'DFE 2645
                        ' The same signed day window as for MANDAT, here tested on
                        ' MDTMASTER.DATE_TIME_CREA.
                        Dim iNbDays As Integer = CInt(p_oValues("MDTEDATECREA"))
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND trunc(MDTMASTER.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTMASTER.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(MDTMASTER.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTMASTER.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(MDTMASTER.DATE_TIME_CREA) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND cast(MDTMASTER.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTMASTER.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(MDTMASTER.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTMASTER.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(MDTMASTER.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTMASTER.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTMASTER.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTMASTER.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTMASTER.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTMASTER.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                    End If
                    If Not p_oValues("MDTEDATES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTEDATES").ToString()) Then 'DFE 2645
                        Dim iNbDays As Integer = CInt(p_oValues("MDTEDATES"))
                        ' MDTMASTERHST names its action column ID_ACTION instead of IDACTION. The
                        ' alias MDTEHST is kept so the date fragments below match the MANDATHST
                        ' version.
                        lstJoins.Append(" AND EXISTS ( SELECT MDTEHST.IDMANDATHST FROM MDTMASTERHST MDTEHST WHERE MDTEHST.ID_ACTION <> 20 AND " &
                            "MDTEHST.IDMANDAT = MDTMASTER.IDMANDAT AND MDTEHST.STATUS = MDTMASTER.STATUS ")
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                        ' Closes the MDTEDATES subquery on MDTMASTERHST.
                        lstJoins.Append(")")
                    End If
                    If Not p_oValues("MDTEAMD") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("MDTEAMD").ToString()) Then ' DFE 2645
                        Dim iNbDays As Integer = CInt(p_oValues("MDTEAMD"))
                        ' MDTEAMD for MDTMASTER requires an MDTMASTERHST row with ID_ACTION 1 or 2
                        ' and STATUS 0 or 3 whose date falls in the day window.
                        lstJoins.Append(" AND EXISTS ( SELECT MDTEHST.IDMANDATHST " &
                                                     "FROM MDTMASTERHST MDTEHST " &
                                                     "WHERE MDTEHST.IDMANDAT = MDTMASTER.IDMANDAT " &
                                                            "AND MDTEHST.ID_ACTION IN (1,2) " &
                                                            "AND MDTEHST.STATUS IN (0,3)")
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(MDTEHST.DATE_TIME_CREA) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(MDTEHST.DATE_TIME_CREA AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(MDTEHST.DATE_TIME_CREA AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                        ' Closes the MDTEAMD subquery on MDTMASTERHST.
                        lstJoins.Append(")")
                    End If
                ElseIf String.Compare(p_oValues("TYPETRANS").ToString, "3002") <> 0 Then
                    ' When IDBATCH is present it takes precedence, and BATCH is ignored.
                    If p_oValues("IDBATCH") Is Nothing Then
                        ' Without IDBATCH, a missing, empty or "MANUAL" BATCH keeps rows with no
                        ' batch, and "ALL" adds no batch condition. Any other value is read as a
                        ' list, so "4,9" gives " AND VIR.IDBATCH in (4,9)".
                        If p_oValues("BATCH") Is Nothing OrElse String.IsNullOrEmpty(p_oValues("BATCH").ToString) OrElse String.Compare(p_oValues("BATCH").ToString, "MANUAL") = 0 Then
                            lstJoins.Append(" AND VIR.IDBATCH IS NULL ")
                        ElseIf String.Compare(p_oValues("BATCH").ToString, "ALL") <> 0 Then
                            lstJoins.Append(" AND VIR.IDBATCH in (")
                            lstJoins.Append(m_ToNumericList(p_oValues("BATCH")))
                            lstJoins.Append(")")
                        End If
                    Else
                        ' The IDBATCH value goes through m_ToNumericList before it is appended
                        ' after "=".
                        lstJoins.Append(" AND VIR.IDBATCH = ")
                        lstJoins.Append(m_ToNumericList(p_oValues("IDBATCH")))
                    End If
                    ' expstatus is checked only for presence, so an empty value reaches
                    ' m_ToNumericList and throws there. "1,2" gives " AND VIR.STATUS in(1,2)".
                    If Not p_oValues("expstatus") Is Nothing Then
                        lstJoins.Append(" AND VIR.STATUS in(")
                        lstJoins.Append(m_ToNumericList(p_oValues("expstatus")))
                        lstJoins.Append(")")
                    End If
                    If Not p_oValues("DATECREA") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("DATECREA").ToString()) Then 'DFE 2645
                        ' DATECREA applies the signed day window to VIR.REC_DATE. For example, 0
                        ' keeps records whose REC_DATE falls on today.
                        Dim iNbDays As Integer = CInt(p_oValues("DATECREA"))
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                ' As in the mandate branches, trunc on both sides means a record
                                ' from any hour of a day inside the window matches.
                                lstJoins.Append(" AND trunc(VIR.REC_DATE) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(VIR.REC_DATE) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(VIR.REC_DATE) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(VIR.REC_DATE) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(VIR.REC_DATE) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                ' Type 3 casts REC_DATE to DATE, so its time of day does not
                                ' affect the comparison.
                                lstJoins.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(VIR.REC_DATE AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                ' Flooring the float value of REC_DATE gives midnight of the same
                                ' day. This lets it be compared with the floored getdate().
                                lstJoins.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(VIR.REC_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                    End If
                    If Not p_oValues("DATES") Is Nothing AndAlso Not String.IsNullOrEmpty(p_oValues("DATES").ToString()) Then 'DFE 2645
                        Dim iNbDays As Integer = CInt(p_oValues("DATES"))
                        ' DATES requires a row in the table named by m_strStatusTab with the same
                        ' IDTRSVIR and the current STATUS whose STATUS_DATE falls in the window.
                        ' For type "7" that table is ORDERPAYSTATUS; otherwise it is whatever name
                        ' the member already holds.
                        lstJoins.Append(" AND EXISTS ( SELECT STATUS_VIR.IDTRSVIR" &
                                                " FROM " & m_strStatusTab & " STATUS_VIR" &
                                                " WHERE STATUS_VIR.IDTRSVIR = VIR.IDTRSVIR AND STATUS_VIR.STATUS = VIR.STATUS ")
                        If Dsn_FiType = 2 Then
                            If iNbDays < 0 Then
                                ' The window is tested on STATUS_VIR.STATUS_DATE, inside the
                                ' EXISTS that is still open.
                                lstJoins.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                                lstJoins.Append(" <= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                                lstJoins.Append(" >= trunc(SYSDATE) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                                lstJoins.Append(" >= trunc(SYSDATE)")
                                lstJoins.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                                lstJoins.Append(" <= trunc(SYSDATE) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND trunc(STATUS_VIR.STATUS_DATE) ")
                                lstJoins.Append(" = trunc(SYSDATE)")
                            End If
                        ElseIf Dsn_FiType = 3 Then
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE")
                                lstJoins.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                                lstJoins.Append(" >= CURRENT_DATE")
                                lstJoins.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                                lstJoins.Append(" <= CURRENT_DATE + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND cast(STATUS_VIR.STATUS_DATE AS DATE) ")
                                lstJoins.Append(" = CURRENT_DATE")
                            End If
                        Else
                            If iNbDays < 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) - ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays > 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" >= CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                                lstJoins.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" <= CAST(FLOOR(CAST( getdate() AS float)) AS datetime) + ")
                                lstJoins.Append(Math.Abs(iNbDays))
                            ElseIf iNbDays = 0 Then
                                lstJoins.Append(" AND CAST(FLOOR(CAST(STATUS_VIR.STATUS_DATE AS float)) AS datetime) ")
                                lstJoins.Append(" = CAST(FLOOR(CAST( getdate() AS float)) AS datetime)")
                            End If
                        End If
                        ' Closes the DATES subquery after its date window.
                        lstJoins.Append(")")
                    End If
                End If
            End If

            ' Construction des champs
            m_RunRequest(hwdXmlFile, lstJoins.ToString(), lstFields.ToString(), lstOrderFields.ToString(), MyHashTable, MyCmd, p_oValues)

            ' Runs after m_RunRequest returns. Rolling back means nothing done on Cnn inside the
            ' transaction is committed, and the transaction is ended before the connection is
            ' closed.
            Cnn.RollbackTrans()

            ' Fin du fichier intermédiaire 
            hwdXmlFile.Write("</data>")
            MyCmd = Nothing

            ' This close runs only on success. On failure the connection goes to FreeDbContext
            ' instead.
            Cnn.Close()
            Cnn = Nothing

            ' Closing flushes the buffered writer. Without this step the trailing </data>, and
            ' possibly part of the rows, could stay unwritten.
            hwdXmlFile.Close()
            hwdXmlFile.Dispose()
            hwdXmlFile = Nothing
        Catch exc As Exception
            ' FreeDbContext takes a recordset argument, but no recordset exists at this level, so
            ' Nothing is passed.
            Dim myRs As ADODB.Recordset = Nothing
            ' Receives the command, the connection and lTrans so it can release whatever was
            ' created before the failure.
            FreeDbContext(myRs, MyCmd, Cnn, lTrans)
            ' The writer is Nothing if CreateText itself failed, so it is closed only when it was
            ' actually created.
            If Not hwdXmlFile Is Nothing Then
                hwdXmlFile.Close()
                hwdXmlFile.Dispose()
                hwdXmlFile = Nothing
            End If
            ' WriteStackTrace is a member flag. The first failure appends the stack trace inside
            ' an XML comment and sets the flag; later failures send only the message.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                ' Every error leaving this method carries the [9000] prefix, whatever its original
                ' exception type.
                RaiseComException("[9000]" & exc.Message & "<!--" & exc.StackTrace & "-->")
            Else
                RaiseComException("[9000]" & exc.Message)
            End If
        Finally
            ' Runs on both paths and only clears local references.
            myhtJoins = Nothing
            lstJoins = Nothing
            lstFields = Nothing
            lstOrderFields = Nothing
            MyHashTable = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Turns a comma-separated list into SQL text of plain integers. Each item is trimmed, parsed
    ''' with the invariant culture and reformatted, so " 007, +5,-2" becomes "7,5,-2". Blank items,
    ''' values outside the Long range and anything other than an optional sign followed by digits
    ''' throw ArgumentException. An empty input also throws, because splitting it gives one empty
    ''' item.
    ''' </summary>
    Private Function m_ToNumericList(ByVal p_oValue As Object) As String
        Dim items As New List(Of String)
        ' Splits on commas only, so "1;2" stays one item and fails to parse.
        For Each part As String In p_oValue.ToString().Split(","c)
            Dim lngValue As Long
            ' Trim runs before parsing because the number style allows a leading sign but no
            ' surrounding whitespace. A space inside an item, as in "1 2", still fails.
            If Not Long.TryParse(part.Trim(), System.Globalization.NumberStyles.AllowLeadingSign, System.Globalization.CultureInfo.InvariantCulture, lngValue) Then
                Throw New ArgumentException("Invalid numeric value in request: " & part)
            End If
            ' Reformatting with the invariant culture drops leading zeros and plus signs: "+05"
            ' becomes "5".
            items.Add(lngValue.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        ' Items are joined with bare commas, such as "1,2,3", ready to go inside IN (...) or after
        ' "=".
        Return String.Join(",", items)
    End Function

End Class
