' Serves an exception-handling screen over payment data and follows two patterns. Three list
' functions build a SELECT against VIR, REMISE, PAYBATCH, PAYCORRID and CAT_TRANS_PAY and return
' the rows as an XML string made of <lst> and <row> elements. Four procedures cancel, replay or
' re-status a batch's or a file's transfers and remises inside one ADO transaction, each writing a
' history row before it changes the status. Every method opens its own ADODB connection on Dsn_Fi
' with a client-side cursor, prepares it through the inherited InitCommand and InitConnection, and
' limits VIR to the current Entity_Name through VPNAME. On failure every method hands its objects
' to FreeDbContext and reports through RaiseComException with a numeric prefix, sharing the
' inherited WriteStackTrace flag.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Reflection
Imports System.Text

''' <summary>
''' Declares no fields of its own: each call builds and releases its own connection and command, so
''' calls share only what comes from BASE, such as Entity_Name, Dsn_Fi, the user names and the
''' WriteStackTrace flag.
''' </summary>
Public Class ImplPROCEDURE
    Inherits BASE

    '#################################################################################################
    '##                                   PROCEDURE DE TRAITEMENT                                   ##
    '#################################################################################################

    Public Sub New()
        MyBase.New()
    End Sub

#Region "API Publique"

    '------------------------------------------------------------------------------------------------------------------
    ' Liste des remises avec exceptions
    '------------------------------------------------------------------------------------------------------------------
    Public Function ImplLstProcExcep(ByVal p_strTypeSearch As String, ByVal p_strTxtSearch As String) As String

        ' Lists the transfers of the current entity together with their remise. p_strTypeSearch
        ' picks one filter: "1" is an exact IDTRSVIR, "2" a REFERENCE prefix, "3" an exact
        ' IDREMISE and "4" a remise label prefix. Any other value, Nothing included, adds no
        ' filter, because String.Compare treats Nothing as unequal to each literal. When nothing
        ' matches, the result is "<lst></lst>".
        Dim objDOMResult As New StringBuilder("", 4096)

        'Requete SQL
        Dim objSQL As New StringBuilder("", 1024)

        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        Dim objRecordset As ADODB.Recordset = Nothing

        ' Presetting the result to an empty string means that, if control leaves through the Catch
        ' without RaiseComException throwing, the caller gets "" rather than Nothing.
        ImplLstProcExcep = ""

        Try

            objSQL.Append("SELECT VIR.IDBATCH,REMISE.IDREMISE,REMISE.LIB_REMISE,VIR.IDTRSVIR,VIR.REFERENCE,VIR.OP_DATE,VIR.VIR_TYPE,VIR.STATUS AS VS,REMISE.STATUS AS RS,VIR.MOTIF FROM VIR")
            ' The entity condition sits in the ON clause, not in WHERE, so a transfer whose
            ' IDREMISE has no REMISE row for this entity is still returned. Its LIB_REMISE and RS
            ' then come back as DBNull, and ToString turns that into an empty element.
            objSQL.Append(" LEFT OUTER JOIN REMISE ON VIR.IDREMISE = REMISE.IDREMISE AND REMISE.VPNAME = '" & Entity_Name & "'")
            objSQL.Append(" WHERE ")
            objSQL.Append(" VIR.VPNAME = '" & Entity_Name & "'")
            '------------------------------------------------------------------------------------------------------------------
            ' Recherche par IDTRSVIR
            '------------------------------------------------------------------------------------------------------------------
            If String.Compare(p_strTypeSearch, "1") = 0 Then
                ' Long.Parse both checks and normalises the id: " 0042" becomes "42", and
                ' non-numeric or out-of-range text throws, which lands in the Catch as [17000].
                ' Only a formatted integer therefore reaches the SQL text.
                objSQL.Append(" AND VIR.IDTRSVIR = " & Long.Parse(p_strTxtSearch).ToString())
            Else
                '------------------------------------------------------------------------------------------------------------------
                ' Recherche par Code Remise
                '------------------------------------------------------------------------------------------------------------------
                If String.Compare(p_strTypeSearch, "2") = 0 Then
                    ' Quotes are doubled, so O'Brien becomes N'O''Brien%', and Nothing is treated
                    ' as "", which gives N'%' and matches every non-null reference. The N prefix
                    ' makes the literal Unicode.
                    objSQL.Append(" AND VIR.REFERENCE like N'" & If(p_strTxtSearch, "").Replace("'", "''") & "%'")
                Else
                    '------------------------------------------------------------------------------------------------------------------
                    ' Recherche par Code Id Remise
                    '------------------------------------------------------------------------------------------------------------------
                    If String.Compare(p_strTypeSearch, "3") = 0 Then
                        objSQL.Append(" AND VIR.IDREMISE = " & Long.Parse(p_strTxtSearch).ToString())
                    Else
                        '------------------------------------------------------------------------------------------------------------------
                        ' Recherche par libellé remise
                        '------------------------------------------------------------------------------------------------------------------
                        If String.Compare(p_strTypeSearch, "4") = 0 Then
                            ' The condition on REMISE.LIB_REMISE is in WHERE, and LIKE on NULL is
                            ' never true, so for this search type transfers without a matching
                            ' remise drop out and the outer join acts like an inner one.
                            objSQL.Append(" AND REMISE.LIB_REMISE like N'" & If(p_strTxtSearch, "").Replace("'", "''") & "%'")
                        End If
                    End If
                End If
            End If

            ' The setup order is the same in every method: prepare the command, set a client-side
            ' cursor before opening, open on Dsn_Fi, apply InitConnection, then attach the
            ' command. The recordset that Execute returns is read forward once by the loop below.
            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion
            objCommand.CommandText = objSQL.ToString
            ' If no row matches, EOF is already true, the loop body never runs and the XML stays
            ' "<lst></lst>".
            objRecordset = objCommand.Execute()

            'Parse du recordset et génération du flux de retour
            objDOMResult.Append("<lst>")

            ' Each record becomes one <row> with a fixed child order. The free-text columns
            ' LIB_REMISE and REFERENCE are wrapped in CDATA so that characters such as & or < do
            ' not break the XML; the other columns are appended as their raw ToString.
            While Not objRecordset.EOF
                objDOMResult.Append("<row>")

                objDOMResult.Append("<idbatch>")
                objDOMResult.Append(objRecordset.Fields("IDBATCH").Value.ToString)
                objDOMResult.Append("</idbatch>")

                objDOMResult.Append("<idrem>")
                objDOMResult.Append(objRecordset.Fields("IDREMISE").Value.ToString)
                objDOMResult.Append("</idrem>")

                objDOMResult.Append("<lib_rem><![CDATA[")
                objDOMResult.Append(objRecordset.Fields("LIB_REMISE").Value.ToString)
                objDOMResult.Append("]]></lib_rem>")

                objDOMResult.Append("<idtrs>")
                objDOMResult.Append(objRecordset.Fields("IDTRSVIR").Value.ToString)
                objDOMResult.Append("</idtrs>")

                objDOMResult.Append("<ref><![CDATA[")
                objDOMResult.Append(objRecordset.Fields("REFERENCE").Value.ToString)
                objDOMResult.Append("]]></ref>")

                'DATE OPERATION
                If GetThreadLocale() = 1033 Then
                    objDOMResult.Append("<op_date>")
                    objDOMResult.Append(CType(objRecordset.Fields("OP_DATE").Value, Date).ToString("MM/dd/yyyy"))
                    objDOMResult.Append("</op_date>")
                Else
                    objDOMResult.Append("<op_date>")
                    objDOMResult.Append(CType(objRecordset.Fields("OP_DATE").Value, Date).ToString("dd/MM/yyyy"))
                    objDOMResult.Append("</op_date>")
                End If

                objDOMResult.Append("<vir_type>")
                objDOMResult.Append(objRecordset.Fields("VIR_TYPE").Value.ToString)
                objDOMResult.Append("</vir_type>")

                objDOMResult.Append("<vs>")
                objDOMResult.Append(objRecordset.Fields("VS").Value.ToString)
                objDOMResult.Append("</vs>")

                objDOMResult.Append("<rs>")
                objDOMResult.Append(objRecordset.Fields("RS").Value.ToString)
                objDOMResult.Append("</rs>")

                objDOMResult.Append("<m>")
                objDOMResult.Append(objRecordset.Fields("MOTIF").Value.ToString)
                objDOMResult.Append("</m>")

                objDOMResult.Append("</row>")
                objRecordset.MoveNext()
            End While

            objDOMResult.Append("</lst>")

            'Fermeture/libération des objets de travail
            objRecordset.Close()
            objRecordset = Nothing
            objCommand = Nothing
            ' The success path closes the recordset before its connection. The Catch instead hands
            ' every object to FreeDbContext, whatever stage was reached.
            objConnexion.Close()
            objConnexion = Nothing

            ' The string is taken from the builder here, before Finally drops the builder
            ' reference. Exit Function still runs the Finally block.
            ImplLstProcExcep = objDOMResult.ToString

            Exit Function

        Catch ex As Exception
            ' objRecordset is still Nothing if the failure came before Execute. The last argument
            ' is 0 because this method never opens a transaction.
            Call FreeDbContext(objRecordset, objCommand, objConnexion, 0)
            ' The first error raised while the flag is clear carries the stack trace inside an XML
            ' comment and then sets the flag, so later errors in any method that reads this flag
            ' carry only the prefix and the message. The prefix tells which operation failed; the
            ' other methods use 17001 to 17004.
            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17000]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17000]" & ex.Message)
            End If

        Finally
            ' The Finally block runs on both paths and only releases the builder references.
            objSQL = Nothing
            objDOMResult = Nothing
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------------------
    ' Liste des batchs avec exceptions
    '------------------------------------------------------------------------------------------------------------------
    Public Function ImplLstProcExcepBatch(ByVal p_strTypeSearch As String, ByVal p_strTxtSearch As String) As String

        ' Returns one row per batch of the current entity, with its description, transfer type,
        ' category label, creation date, number of distinct remises, number of transfers and batch
        ' status. Type "1" restricts the result to one IDBATCH; any other type lists every batch
        ' that has transfers for this entity.
        Dim objDOMResult As New StringBuilder("", 4096)

        'Requete SQL
        Dim objSQL As New StringBuilder("", 1024)
        ' This fragment starts with " AND" and is spliced into three places: both count subqueries
        ' and the outer WHERE, so the counts and the outer rows cover the same batch. When no
        ' filter applies it stays empty, which is valid because each of those places already has a
        ' condition before it.
        Dim objCountCriterias As New StringBuilder("", 1024)

        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        Dim objRecordset As ADODB.Recordset = Nothing

        ImplLstProcExcepBatch = ""

        Try

            '------------------------------------------------------------------------------------------------------------------
            ' Recherche par IDBATCH
            '------------------------------------------------------------------------------------------------------------------
            If String.Compare(p_strTypeSearch, "1") = 0 Then
                ' The same Long.Parse check as the list above: a non-numeric batch id fails with
                ' [17001] before any connection is opened.
                objCountCriterias.Append(" AND VIR.IDBATCH = " & Long.Parse(p_strTxtSearch).ToString())
            End If

            objSQL.Append("SELECT PAYBATCH.IDBATCH,PAYBATCH.APP_DESC,VIR.VIR_TYPE,CAT_TRANS_PAY.LIBELLE,PAYBATCH.REC_DATE,RM.CNTRM,TRS.CNTTRS,PAYBATCH.STATUS FROM CAT_TRANS_PAY,PAYBATCH,VIR, ")
            ' The RM subquery counts remises per batch: the inner GROUP BY gives one row per
            ' distinct IDREMISE in the batch, and the outer COUNT counts those rows. For example,
            ' transfers on remises 10, 10 and 11 give two inner rows, so CNTRM is 2, while the TRS
            ' subquery below counts all three, so CNTTRS is 3.
            objSQL.Append(" (SELECT COUNT(*) AS CNTRM, TAB.IDBATCH FROM (SELECT VIR.IDREMISE,VIR.IDBATCH FROM VIR WHERE VIR.VPNAME = '" & Entity_Name & "'")
            objSQL.Append(objCountCriterias.ToString)
            objSQL.Append(" GROUP BY VIR.IDREMISE,VIR.IDBATCH) TAB GROUP BY TAB.IDBATCH) RM,")
            ' TRS counts every transfer row of the entity per batch, with no grouping by remise.
            objSQL.Append(" (SELECT COUNT(*) AS CNTTRS,VIR.IDBATCH FROM VIR WHERE VIR.VPNAME = '" & Entity_Name & "'")
            objSQL.Append(objCountCriterias.ToString)
            objSQL.Append(" GROUP BY VIR.IDBATCH) TRS")
            objSQL.Append(" WHERE ")
            objSQL.Append(" VIR.VPNAME = '" & Entity_Name & "'")
            ' The comma-separated tables are inner joins, so a batch appears only if it has at
            ' least one transfer for this entity whose IDCAT matches a CAT_TRANS_PAY row.
            objSQL.Append(" AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND PAYBATCH.IDBATCH = VIR.IDBATCH AND VIR.IDBATCH = RM.IDBATCH AND VIR.IDBATCH = TRS.IDBATCH ")
            objSQL.Append(objCountCriterias.ToString)
            ' Without this GROUP BY the join would return one row per transfer. Grouping on every
            ' selected column gives one row per combination of batch, transfer type and category,
            ' so a batch mixing two VIR_TYPE values gives two rows that carry the same counts.
            objSQL.Append(" GROUP BY PAYBATCH.IDBATCH,PAYBATCH.APP_DESC,VIR.VIR_TYPE,CAT_TRANS_PAY.LIBELLE,PAYBATCH.REC_DATE,RM.CNTRM,TRS.CNTTRS,PAYBATCH.STATUS")
            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion
            objCommand.CommandText = objSQL.ToString
            objRecordset = objCommand.Execute()

            'Parse du recordset et génération du flux de retour
            objDOMResult.Append("<lst>")

            While Not objRecordset.EOF
                objDOMResult.Append("<row>")

                objDOMResult.Append("<idbatch>")
                objDOMResult.Append(objRecordset.Fields("IDBATCH").Value.ToString)
                objDOMResult.Append("</idbatch>")

                objDOMResult.Append("<desc><![CDATA[")
                objDOMResult.Append(objRecordset.Fields("APP_DESC").Value.ToString)
                objDOMResult.Append("]]></desc>")

                objDOMResult.Append("<vtype>")
                objDOMResult.Append(objRecordset.Fields("VIR_TYPE").Value.ToString)
                objDOMResult.Append("</vtype>")

                objDOMResult.Append("<cat><![CDATA[")
                objDOMResult.Append(objRecordset.Fields("LIBELLE").Value.ToString)
                objDOMResult.Append("]]></cat>")

                'DateCreation
                If GetThreadLocale() = 1033 Then
                    objDOMResult.Append("<dcrea>")
                    objDOMResult.Append(CType(objRecordset.Fields("REC_DATE").Value, Date).ToString("MM/dd/yyyy"))
                    objDOMResult.Append("</dcrea>")
                Else
                    objDOMResult.Append("<dcrea>")
                    objDOMResult.Append(CType(objRecordset.Fields("REC_DATE").Value, Date).ToString("dd/MM/yyyy"))
                    objDOMResult.Append("</dcrea>")
                End If

                ' CNTRM and CNTTRS come from the RM and TRS subqueries, so they count all of the
                ' batch's transfers and not just the rows shown.
                objDOMResult.Append("<nbrm>")
                objDOMResult.Append(objRecordset.Fields("CNTRM").Value.ToString)
                objDOMResult.Append("</nbrm>")

                objDOMResult.Append("<nbtrs>")
                objDOMResult.Append(objRecordset.Fields("CNTTRS").Value.ToString)
                objDOMResult.Append("</nbtrs>")

                objDOMResult.Append("<s>")
                objDOMResult.Append(objRecordset.Fields("STATUS").Value.ToString)
                objDOMResult.Append("</s>")

                objDOMResult.Append("</row>")
                objRecordset.MoveNext()
            End While

            objDOMResult.Append("</lst>")

            'Fermeture/libération des objets de travail
            objRecordset.Close()
            objRecordset = Nothing
            objCommand = Nothing
            objConnexion.Close()
            objConnexion = Nothing

            ImplLstProcExcepBatch = objDOMResult.ToString

            Exit Function

        Catch ex As Exception
            ' objRecordset is Nothing when the query failed before Execute returned; 0 is passed
            ' because no transaction is opened here.
            Call FreeDbContext(objRecordset, objCommand, objConnexion, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17001]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17001]" & ex.Message)
            End If

        Finally

            ' The Finally block only releases the three builder references, including the shared
            ' criteria fragment.
            objSQL = Nothing
            objDOMResult = Nothing
            objCountCriterias = Nothing

        End Try

    End Function

    '------------------------------------------------------------------------------------------------------------------
    ' Liste des fichiers avec exceptions
    '------------------------------------------------------------------------------------------------------------------
    Public Function ImplLstProcExcepFile(ByVal p_strTypeSearch As String, ByVal p_strTxtSearch As String) As String

        ' Returns one row per file IDFIC found in PAYCORRID, with its transfer type and category,
        ' its number of distinct remises, its number of linked transfer rows and the number of
        ' those transfers at status 13 for this entity. Type "1" restricts the result to one
        ' IDFIC.
        Dim objDOMResult As New StringBuilder("", 4096)

        'Requete SQL
        Dim objSQL As New StringBuilder("", 1024)
        ' Unlike the batch list, this fragment has no leading AND, because each of its four uses
        ' comes directly after a WHERE.
        Dim objCountCriterias As New StringBuilder("", 1024)

        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        Dim objRecordset As ADODB.Recordset = Nothing

        ImplLstProcExcepFile = ""

        Try

            '------------------------------------------------------------------------------------------------------------------
            ' Recherche par IDFIC
            '------------------------------------------------------------------------------------------------------------------
            If String.Compare(p_strTypeSearch, "1") = 0 Then
                ' The IDFIC is parsed to a Long first, so invalid text fails with [17002] before
                ' the connection is opened.
                objCountCriterias.Append(" PAYCORRID.IDFIC = " & Long.Parse(p_strTxtSearch).ToString())
            Else
                ' Other search types add no filter, but each WHERE still needs a term before AND.
                objCountCriterias.Append(" 1 = 1")
            End If

            ' Here the connection is opened before the SQL is built, so a failure in Open reaches
            ' the Catch with objRecordset still Nothing.
            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion

            'Requete  de comptage des Bordereaux,Trésors,Remises
            objSQL.Append("SELECT PAYCORRID.IDFIC,VIR.VIR_TYPE,CAT_TRANS_PAY.LIBELLE,RM.CNTRM,TRS.CNTTRS,TRSANNU.CNTTRSANNU FROM CAT_TRANS_PAY,VIR,")
            ' The RM subquery counts distinct remises per file: grouping on IDREMISE and IDFIC
            ' collapses repeated remises before the outer COUNT, the same scheme as the batch
            ' list.
            objSQL.Append(" (SELECT COUNT(*) AS CNTRM,TAB.IDFIC FROM (SELECT PAYCORRID.IDREMISE,PAYCORRID.IDFIC FROM PAYCORRID WHERE ")
            objSQL.Append(objCountCriterias.ToString)
            objSQL.Append(" GROUP BY PAYCORRID.IDREMISE,PAYCORRID.IDFIC) TAB GROUP BY TAB.IDFIC) RM,")
            ' The TRS subquery counts the PAYCORRID rows, that is the linked transfers, for each
            ' file.
            objSQL.Append(" (SELECT COUNT(*) AS CNTTRS,PAYCORRID.IDFIC FROM PAYCORRID WHERE ")
            objSQL.Append(objCountCriterias.ToString)
            ' PAYCORRID is LEFT OUTER JOINed to TRSANNU, so a file with no transfer at status 13
            ' still appears. Its CNTTRSANNU is then NULL and is written as an empty <nbtrsannu>
            ' element.
            objSQL.Append(" GROUP BY PAYCORRID.IDFIC) TRS, PAYCORRID LEFT OUTER JOIN ")
            objSQL.Append(" (SELECT COUNT(*) AS CNTTRSANNU,PAYCORRID.IDFIC FROM VIR,PAYCORRID WHERE ")
            objSQL.Append(objCountCriterias.ToString)
            ' TRSANNU joins PAYCORRID to VIR and counts, per file, only the rows whose transfer
            ' has STATUS 13 and belongs to this entity.
            objSQL.Append(" AND VIR.STATUS = 13 AND VIR.VPNAME = '" & Entity_Name & "' AND VIR.IDTRSVIR = PAYCORRID.IDTRSVIR GROUP BY PAYCORRID.IDFIC) TRSANNU ON PAYCORRID.IDFIC = TRSANNU.IDFIC ")
            objSQL.Append(" WHERE ")
            objSQL.Append(objCountCriterias.ToString)
            objSQL.Append(" AND VIR.VPNAME = '" & Entity_Name & "'")
            ' These inner join conditions tie each PAYCORRID row to its VIR transfer and to the
            ' file's RM and TRS counts. A file therefore needs at least one linked transfer of
            ' this entity with a known category to appear.
            objSQL.Append(" AND CAT_TRANS_PAY.IDCAT = VIR.IDCAT AND PAYCORRID.IDTRSVIR = VIR.IDTRSVIR AND PAYCORRID.IDFIC = RM.IDFIC AND PAYCORRID.IDFIC = TRS.IDFIC ")
            ' Grouping on every selected column collapses the per-transfer join rows into one row
            ' per file, transfer type and category.
            objSQL.Append(" GROUP BY PAYCORRID.IDFIC,VIR.VIR_TYPE,CAT_TRANS_PAY.LIBELLE,RM.CNTRM,TRS.CNTTRS,TRSANNU.CNTTRSANNU")


            objCommand.CommandText = objSQL.ToString
            ' CommandText has already received its own string from ToString, so clearing the
            ' builder does not change the query about to run.
            objSQL.Remove(0, objSQL.Length)

            ' The returned recordset is read once, front to back, by the loop below.
            objRecordset = objCommand.Execute()

            'Parse du recordset et génération du flux de retour
            objDOMResult.Append("<lst>")

            While Not objRecordset.EOF
                objDOMResult.Append("<row>")

                objDOMResult.Append("<idfic>")
                objDOMResult.Append(objRecordset.Fields("IDFIC").Value.ToString)
                objDOMResult.Append("</idfic>")

                objDOMResult.Append("<vtype>")
                objDOMResult.Append(objRecordset.Fields("VIR_TYPE").Value.ToString)
                objDOMResult.Append("</vtype>")

                objDOMResult.Append("<cat><![CDATA[")
                objDOMResult.Append(objRecordset.Fields("LIBELLE").Value.ToString)
                objDOMResult.Append("]]></cat>")

                objDOMResult.Append("<nbrm>")
                objDOMResult.Append(objRecordset.Fields("CNTRM").Value.ToString)
                objDOMResult.Append("</nbrm>")

                objDOMResult.Append("<nbtrs>")
                objDOMResult.Append(objRecordset.Fields("CNTTRS").Value.ToString)
                objDOMResult.Append("</nbtrs>")

                ' This element is empty for files that the outer join left without a match in
                ' TRSANNU.
                objDOMResult.Append("<nbtrsannu>")
                objDOMResult.Append(objRecordset.Fields("CNTTRSANNU").Value.ToString)
                objDOMResult.Append("</nbtrsannu>")

                objDOMResult.Append("</row>")
                objRecordset.MoveNext()
            End While

            objDOMResult.Append("</lst>")

            'Fermeture/libération des objets de travail
            objRecordset.Close()
            objRecordset = Nothing
            objCommand = Nothing
            objConnexion.Close()
            objConnexion = Nothing

            ImplLstProcExcepFile = objDOMResult.ToString

            Exit Function

        Catch ex As Exception
            ' The cleanup gets 0 as the transaction level because this query runs outside any
            ' transaction.
            Call FreeDbContext(objRecordset, objCommand, objConnexion, 0)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17002]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17002]" & ex.Message)
            End If

        Finally

            objSQL = Nothing
            objDOMResult = Nothing
            objCountCriterias = Nothing

        End Try

    End Function

    '-------------------------------------------------------------------------------------------------------------------
    ' Annulation du batch (Status de fichier + de remise + Trésors)
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub ImplAnnulBatch(ByVal p_strIdBatch As String)

        ' Cancels one batch, but only if its PAYBATCH row has status 2. In that case the batch
        ' moves to 7, its transfers to 13 and its remises to 6, and history rows are written for
        ' each change, all in one transaction. If the batch is unknown or at another status,
        ' nothing else runs and an empty transaction is committed.
        Dim objSQL As New StringBuilder("", 1024)

        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        ' Holds the level returned by BeginTrans. It stays 0 if the failure happens before the
        ' transaction starts, and that is the value FreeDbContext receives.
        Dim lngTrnsId As Integer = 0
        ' Receives the RecordsAffected count from the first Execute, which passes it by reference.
        Dim objUpdate As Object = Nothing

        Try

            ' The batch id is parsed to a Long before any SQL is built; invalid input fails with
            ' [17003] before a connection is opened.
            p_strIdBatch = Long.Parse(p_strIdBatch).ToString()

            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion
            ' Every statement below runs on this connection inside this transaction, and nothing
            ' is committed until CommitTrans.
            lngTrnsId = objConnexion.BeginTrans()

            'Annulation du Batch (insertion des Status dans la table correspondante)
            objSQL.Append("UPDATE PAYBATCH SET STATUS = 7 WHERE STATUS = 2 AND IDBATCH = ")
            objSQL.Append(p_strIdBatch)
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            ' The STATUS = 2 guard in the UPDATE also serves as the precondition:
            ' adExecuteNoRecords builds no recordset, and the number of rows changed lands in
            ' objUpdate.
            objCommand.Execute(objUpdate, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            ' CLng on the late-bound Object relies on Option Strict Off. A zero count skips every
            ' other statement.
            If CLng(objUpdate) <> 0 Then

                'Insertion du status
                objSQL.Append("INSERT INTO STATUS_PAYBATCH (IDBATCH,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) VALUES (")
                ' Writes one STATUS_PAYBATCH history row with status 7. {fn now()} is an ODBC
                ' escape that the database evaluates, so the timestamp is the server's time.
                ' FullUser_Name has its quotes doubled inside an N'' Unicode literal.
                objSQL.Append(p_strIdBatch)
                objSQL.Append(",7,{fn now()},'")
                objSQL.Append(User_Name)
                objSQL.Append("',N'")
                objSQL.Append(FullUser_Name.Replace("'", "''"))
                objSQL.Append("')")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Insertion du status de virement en STATUS_VIR
                objSQL.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR")
                ' This history insert runs before the VIR update below because both filter on
                ' STATUS <> 13: run afterwards, the SELECT would find no rows and no history would
                ' be written. Each row records IDCAUSE 12.
                objSQL.Append(",13,{fn now()},'")
                objSQL.Append(User_Name)
                objSQL.Append("',N'")
                objSQL.Append(FullUser_Name.Replace("'", "''"))
                objSQL.Append("',12 FROM VIR WHERE STATUS <> 13 AND IDBATCH = ")
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Annulation des VIR
                objSQL.Append("UPDATE VIR SET STATUS = 13 WHERE STATUS <> 13 AND IDBATCH = ")
                ' Transfers already at 13 are left alone, so they get neither a new history row
                ' nor an update.
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Insertion du status de remise en STATUS_REMISE
                objSQL.Append("INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) SELECT IDREMISE")
                ' The remise history is written before the remise update for the same reason,
                ' since both filter on STATUS <> 6. Remises are found through the batch's VIR rows
                ' for this entity, and GROUP BY lists each IDREMISE once in the subquery.
                objSQL.Append(",6,{fn now()},'")
                objSQL.Append(User_Name)
                objSQL.Append("',N'")
                objSQL.Append(FullUser_Name.Replace("'", "''"))
                objSQL.Append("' FROM REMISE WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM VIR WHERE IDBATCH = ")
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "' GROUP BY IDREMISE)")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Annulation des Remises
                objSQL.Append("UPDATE REMISE SET STATUS = 6 WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM VIR WHERE IDBATCH = ")
                ' Uses the same subquery and STATUS <> 6 filter as the history insert above, so
                ' each remise updated here got exactly one history row.
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "' GROUP BY IDREMISE)")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            End If
            ' This is also reached when objUpdate was 0, in which case it commits a transaction
            ' that changed nothing.
            objConnexion.CommitTrans()

            objCommand = Nothing

            'Libération des RecordSet et connexion de travail
            objConnexion.Close()
            objConnexion = Nothing

            Exit Sub

        Catch ex As Exception
            ' No recordset is used here, so Nothing is passed together with the transaction level
            ' taken from BeginTrans.
            Call FreeDbContext(Nothing, objCommand, objConnexion, lngTrnsId)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17003]" & ex.Message)
            End If

        Finally
            objSQL = Nothing
            ' The Finally block releases the builder and the affected-count holder on both paths.
            objUpdate = Nothing
        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Annulation de Fichier
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub ImplAnnulFile(ByVal p_strIdFile As String)

        'Requete SQL
        Dim objSQL As New StringBuilder("", 1024)

        ' Cancels every transfer of this entity linked to the file through PAYCORRID, moving it to
        ' 13 with IDCAUSE 14, and moves the linked remises to 6, writing history before each
        ' update, all in one transaction. There is no status precondition on the file: rows
        ' already cancelled are skipped by the filters, and a file with no links changes nothing.
        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        ' The transaction level passed to FreeDbContext; it stays 0 if the failure happens before
        ' BeginTrans.
        Dim lngTrnsId As Integer = 0

        Try

            ' The file id is parsed to a Long, so only an integer is spliced into the four
            ' statements below.
            p_strIdFile = Long.Parse(p_strIdFile).ToString()

            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion
            ' The four statements below either all take effect at CommitTrans or none of them do.
            lngTrnsId = objConnexion.BeginTrans()

            'Annulation du File (insertion des Status dans la table correspondante)
            'Annulation du status de Trésor STATUS_VIR + 
            objSQL.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR")
            ' The history is inserted first because it and the update share the STATUS <> 13
            ' filter; after the update those transfers would no longer be selected.
            objSQL.Append(",13,{fn now()},'")
            objSQL.Append(User_Name)
            objSQL.Append("',N'")
            objSQL.Append(FullUser_Name.Replace("'", "''"))
            objSQL.Append("',14 FROM VIR WHERE STATUS <> 13 AND IDTRSVIR IN (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
            objSQL.Append(p_strIdFile)
            objSQL.Append(")")
            ' Because it follows the subquery's closing parenthesis, this VPNAME condition filters
            ' the VIR rows and not PAYCORRID.
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Annulation des Trésors
            objSQL.Append("UPDATE VIR SET STATUS = 13 WHERE STATUS <> 13 AND IDTRSVIR IN (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
            ' Uses the same filter as the history insert, so each transfer moved to 13 here got
            ' one history row.
            objSQL.Append(p_strIdFile)
            objSQL.Append(")")
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Insertion du status de remise en STATUS_REMISE
            objSQL.Append("INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) SELECT IDREMISE")
            objSQL.Append(",6,{fn now()},'")
            objSQL.Append(User_Name)
            objSQL.Append("',N'")
            objSQL.Append(FullUser_Name.Replace("'", "''"))
            ' The remise history comes before the remise update, since both filter on STATUS <> 6.
            ' Remises are taken from PAYCORRID for this file, each listed once by the GROUP BY.
            objSQL.Append("' FROM REMISE WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            objSQL.Append(p_strIdFile)
            objSQL.Append(" GROUP BY IDREMISE)")
            ' Here the entity condition filters REMISE rows, because it is appended after the IN
            ' subquery has closed.
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Annulation des Remises
            objSQL.Append("UPDATE REMISE SET STATUS = 6 WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            ' Matches the history insert's filter, so each remise updated here got one history
            ' row.
            objSQL.Append(p_strIdFile)
            objSQL.Append(" GROUP BY IDREMISE)")
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' The history rows and the status changes become visible together at this commit.
            objConnexion.CommitTrans()

            objCommand = Nothing

            'Libération des RecordSet et connexion de travail
            objConnexion.Close()
            objConnexion = Nothing

            Exit Sub

        Catch ex As Exception
            ' Failures here use the prefix 17004 and pass the transaction level from BeginTrans.
            Call FreeDbContext(Nothing, objCommand, objConnexion, lngTrnsId)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17004]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17004]" & ex.Message)
            End If

        Finally

            objSQL = Nothing

        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Rejouer le Batch (Status de fichier + de remise + Trésors)
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub ImplReplayBatch(ByVal p_strIdBatch As String)

        ' Replays a batch that is at PAYBATCH status 2: transfers not at 13 move to 6, remises not
        ' at 6 move to 7, and history rows are written for each. The PAYBATCH row itself is not
        ' changed. If the batch is not at status 2, an empty transaction is committed.
        Dim objSQL As New StringBuilder("", 1024)

        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        Dim lngTrnsId As Integer = 0
        ' Used only for the single COUNT query, and closed before any other statement runs.
        Dim objRecordset As ADODB.Recordset
        ' Becomes True only when the COUNT finds the batch at status 2, and it gates every change
        ' below.
        Dim blnbatchexcep As Boolean = False

        Try

            ' The batch id is parsed to a Long first, so invalid text fails before a connection is
            ' opened.
            p_strIdBatch = Long.Parse(p_strIdBatch).ToString()

            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion
            ' The transaction starts before the status check, so the check and the changes below
            ' run on the same transaction.
            lngTrnsId = objConnexion.BeginTrans()

            'Traitement uniquement pour les status chargés (contient des exceptions et n'est pas encore chargé)
            objSQL.Append("SELECT COUNT(*) AS CNT FROM PAYBATCH WHERE STATUS = 2 AND IDBATCH = ")
            objSQL.Append(p_strIdBatch)
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            ' COUNT(*) always returns exactly one row, so Fields("CNT") exists even for an unknown
            ' batch, where its value is 0.
            objRecordset = objCommand.Execute
            If CInt(objRecordset.Fields("CNT").Value) <> 0 Then blnbatchexcep = True
            ' The recordset is closed before the same command runs the non-query statements below.
            objRecordset.Close()

            If blnbatchexcep Then

                'Insertion du status de virement en STATUS_VIR
                objSQL.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR")
                ' The transfer history records status 6 with IDCAUSE 13 for transfers not at 13.
                ' Order matters less here than in the cancel paths: the updated rows become 6,
                ' which still passes STATUS <> 13.
                objSQL.Append(",6,{fn now()},'")
                objSQL.Append(User_Name)
                objSQL.Append("',N'")
                objSQL.Append(FullUser_Name.Replace("'", "''"))
                objSQL.Append("',13 FROM VIR WHERE STATUS <> 13 AND IDBATCH = ")
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Rejouage des VIRs
                objSQL.Append("UPDATE VIR SET STATUS = 6 WHERE STATUS <> 13 AND IDBATCH = ")
                ' Transfers already at 13 keep that status, so a replay does not bring back a
                ' cancelled transfer.
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Insertion du status de remise en STATUS_REMISE
                objSQL.Append("INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) SELECT IDREMISE")
                ' The remise history records status 7 for remises not at 6, found through the
                ' batch's transfers for this entity.
                objSQL.Append(",7,{fn now()},'")
                objSQL.Append(User_Name)
                objSQL.Append("',N'")
                objSQL.Append(FullUser_Name.Replace("'", "''"))
                objSQL.Append("' FROM REMISE WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM VIR WHERE IDBATCH = ")
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "' GROUP BY IDREMISE)")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

                'Rejouage des Remises
                objSQL.Append("UPDATE REMISE SET STATUS = 7 WHERE STATUS <> 6 AND IDREMISE IN (SELECT IDREMISE FROM VIR WHERE IDBATCH = ")
                ' Remises at 6 are skipped, matching the history insert above, so each remise
                ' moved to 7 got one history row.
                objSQL.Append(p_strIdBatch)
                objSQL.Append(" AND VPNAME = '" & Entity_Name & "' GROUP BY IDREMISE)")
                objCommand.CommandText = objSQL.ToString
                objSQL.Remove(0, objSQL.Length)
                objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)
            End If
            ' Also reached when blnbatchexcep is False, committing a transaction that changed
            ' nothing.
            objConnexion.CommitTrans()

            objCommand = Nothing

            'Liberation des RecordSet et connexion de travail
            objConnexion.Close()
            objConnexion = Nothing

            Exit Sub

        Catch ex As Exception
            ' The recordset is passed as Nothing even though one was opened; the transaction level
            ' comes from BeginTrans.
            Call FreeDbContext(Nothing, objCommand, objConnexion, lngTrnsId)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17003]" & ex.Message)
            End If

        Finally
            objSQL = Nothing
        End Try

    End Sub

    '-------------------------------------------------------------------------------------------------------------------
    ' Modification de Status de Trésors et Remise rattachés a un Fichier + Validation du Fichier
    '-------------------------------------------------------------------------------------------------------------------
    Public Sub ImplModifyFile(ByVal p_strIdFile As String, ByVal p_strNewStatus As String)

        'Requete SQL
        Dim objSQL As New StringBuilder("", 1024)

        ' Moves every transfer and remise of this entity linked to the file whose status is
        ' strictly between 2000 and 20000, or exactly 8, to the status the caller gives, with
        ' history rows carrying IDCAUSE 15, all in one transaction. Both bounds are exclusive:
        ' 2001 and 19999 are affected, 2000 and 20000 are not.
        Dim objConnexion As New ADODB.Connection
        Dim objCommand As New ADODB.Command
        Dim lngTrnsId As Integer = 0

        Try

            p_strIdFile = Long.Parse(p_strIdFile).ToString()
            ' The new status is parsed to a Long, so "06" is written as 6 and non-numeric text
            ' fails with [17003] before any connection is opened.
            p_strNewStatus = Long.Parse(p_strNewStatus).ToString()

            InitCommand(objCommand, True)
            objConnexion.CursorLocation = CursorLocationEnum.adUseClient
            objConnexion.Open(Dsn_Fi)
            InitConnection(objConnexion)
            objCommand.ActiveConnection = objConnexion
            lngTrnsId = objConnexion.BeginTrans()

            'Insertion du status de virement en STATUS_VIR
            objSQL.Append("INSERT INTO STATUS_VIR (IDTRSVIR,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME,IDCAUSE) SELECT IDTRSVIR")
            objSQL.Append(",")
            objSQL.Append(p_strNewStatus)
            objSQL.Append(",{fn now()},'")
            objSQL.Append(User_Name)
            objSQL.Append("',N'")
            objSQL.Append(FullUser_Name.Replace("'", "''"))
            ' The history must come before the update. With a new status of 6, the updated
            ' transfers would fall outside both the 2001 to 19999 range and the value 8, so an
            ' insert run afterwards would select nothing.
            objSQL.Append("',15 FROM VIR WHERE ((STATUS > 2000 AND STATUS < 20000) OR STATUS = 8) AND IDTRSVIR IN (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
            objSQL.Append(p_strIdFile)
            objSQL.Append(")")
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Changement de Status des Trésors
            objSQL.Append("UPDATE VIR SET STATUS = ")
            objSQL.Append(p_strNewStatus)
            ' Uses the same status filter and file subquery as the history insert, so each changed
            ' transfer has exactly one history row.
            objSQL.Append(" WHERE ((STATUS > 2000 AND STATUS < 20000) OR STATUS = 8) AND IDTRSVIR IN (SELECT IDTRSVIR FROM PAYCORRID WHERE IDFIC = ")
            objSQL.Append(p_strIdFile)
            objSQL.Append(")")
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Insertion du status de remise en STATUS_REMISE
            objSQL.Append("INSERT INTO STATUS_REMISE (IDREMISE,STATUS,STATUS_DATE,STATUS_VUNAME,STATUS_FULLVUNAME) SELECT IDREMISE")
            objSQL.Append(",")
            objSQL.Append(p_strNewStatus)
            objSQL.Append(",{fn now()},'")
            objSQL.Append(User_Name)
            objSQL.Append("',N'")
            objSQL.Append(FullUser_Name.Replace("'", "''"))
            ' The remise history precedes the remise update for the same reason. The remises come
            ' from PAYCORRID for this file, each listed once by the GROUP BY.
            objSQL.Append("' FROM REMISE WHERE ((STATUS > 2000 AND STATUS < 20000) OR STATUS = 8) AND IDREMISE IN (SELECT IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            objSQL.Append(p_strIdFile)
            objSQL.Append(" GROUP BY IDREMISE)")
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            'Changement de Status des Remises
            objSQL.Append("UPDATE REMISE SET STATUS = ")
            objSQL.Append(p_strNewStatus)
            ' The entity condition appended after the subquery filters REMISE rows by VPNAME.
            objSQL.Append(" WHERE ((STATUS > 2000 AND STATUS < 20000) OR STATUS = 8) AND IDREMISE IN (SELECT IDREMISE FROM PAYCORRID WHERE IDFIC = ")
            objSQL.Append(p_strIdFile)
            objSQL.Append(" GROUP BY IDREMISE)")
            objSQL.Append(" AND VPNAME = '" & Entity_Name & "'")
            objCommand.CommandText = objSQL.ToString
            objSQL.Remove(0, objSQL.Length)
            objCommand.Execute(Missing.Value, Missing.Value, ADODB.ExecuteOptionEnum.adExecuteNoRecords)

            ' All four statements become visible together here. Any failure before this point goes
            ' to FreeDbContext with the transaction level from BeginTrans.
            objConnexion.CommitTrans()
            objCommand = Nothing

            'Libération des RecordSet et connexion de travail
            objConnexion.Close()
            objConnexion = Nothing

            Exit Sub

        Catch ex As Exception

            ' No recordset is used, so Nothing is passed together with the command, the connection
            ' and the transaction level.
            Call FreeDbContext(Nothing, objCommand, objConnexion, lngTrnsId)

            If Not WriteStackTrace Then
                WriteStackTrace = True
                Call RaiseComException("[17003]" & ex.Message & "<!--" & ex.StackTrace & "-->")
            Else
                Call RaiseComException("[17003]" & ex.Message)
            End If

        Finally
            objSQL = Nothing
        End Try

    End Sub

#End Region


End Class
