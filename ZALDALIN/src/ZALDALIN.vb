' Computes and adjusts execution dates for transfer transactions from settings read through ADODB.
' GestionDate loads the date-control flags of a VPNAME. Calendrier loads one calendar's closed
' weekdays and holiday list and shifts a date past non-working days. CutOffTimeRef loads a cut-off
' time and moves today's date to tomorrow once that time has passed, and CategorieCondition loads
' a day count and direction for a payment category. Calendar and cut-off checks skip their rules
' unless the matching load succeeded first, CalendrierLoaded caches calendars by name, and the
' remaining classes are plain data holders for payment jobs, transactions and resumed generations.
Imports System
Imports ADODB


''' <summary>
''' Holds the six date-control settings of one VPNAME as plain integers; they stay at zero until
''' Load assigns them.
''' </summary>
Public Class GestionDate
    '---------------------------------------------------------------------
    '- Module        : GestionDate
    '- Description   : Regroup les donnees concernant la gestion de la date 
    '-                 d execution d une transaction de virement
    '---------------------------------------------------------------------
    Public m_iControleCalendriersVir As Integer
    Public m_iControleCutOffTimeVir As Integer
    Public m_iControleCalendriersOpa As Integer
    Public m_iDecalageDateAnterieurOpa As Integer
    Public m_iDecalageDateEgaleOpa As Integer
    Public m_iControleValDateVir As Integer

    ''' <summary>
    ''' Runs one parameterised query on GESTION_DATE for the given VPNAME and copies the first
    ''' matching row into the six fields. A missing row is not an error: it resets all six to zero
    ''' and still returns True. Any exception returns False and leaves whatever fields were already
    ''' assigned.
    ''' </summary>
    Public Function Load(ByRef pConnection As ADODB.Connection, ByRef pVPName As String) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : Load
        '- Description    : Recupere les parametres de gestion de date
        '- Valeur Retour  : True = Ok
        '- Parametres     : pConnection = Connexion base de donnees
        '-                  pVPName = Nom du ValuePlus
        '---------------------------------------------------------------------
        Dim sSQL As String
        Dim objCommand As New ADODB.Command
        Dim objRs As ADODB.Recordset

        objRs = Nothing

        Try
            '-> Creation de l'objet recordset <-
            objCommand.ActiveConnection = pConnection
            sSQL = ""
            sSQL = sSQL & "select CTRL_CAL_VIR,CTRL_COT_VIR,CTRL_CAL_OPA"
            sSQL = sSQL & ",DATE_ANT_OPA,DATE_EGA_OPA,CTRL_DATE_VAL_VIR"
            sSQL = sSQL & " from GESTION_DATE"
            sSQL = sSQL & " where VPNAME=?"
            objCommand.CommandText = sSQL
            ' The single ? marker is bound to this parameter; its size is kept at least 1 and
            ' Nothing becomes an empty string, so an empty name still yields a valid varchar
            ' parameter.
            objCommand.Parameters.Append(objCommand.CreateParameter("VPNAME", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pVPName)), If(pVPName, "")))
            objRs = objCommand.Execute
            ' Only the first row is read, so if several rows share the VPNAME the others are
            ' ignored.
            If objRs.EOF = False Then
                ' CInt throws on a null column, which lands in the Catch and makes Load return
                ' False.
                m_iControleCalendriersVir = CInt(objRs.Fields("CTRL_CAL_VIR").Value)
                m_iControleCutOffTimeVir = CInt(objRs.Fields("CTRL_COT_VIR").Value)
                m_iControleCalendriersOpa = CInt(objRs.Fields("CTRL_CAL_OPA").Value)
                m_iDecalageDateAnterieurOpa = CInt(objRs.Fields("DATE_ANT_OPA").Value)
                m_iDecalageDateEgaleOpa = CInt(objRs.Fields("DATE_EGA_OPA").Value)
                m_iControleValDateVir = CInt(objRs.Fields("CTRL_DATE_VAL_VIR").Value)
            Else
                ' No configuration row means every control is treated as 0.
                m_iControleCalendriersVir = 0
                m_iControleCutOffTimeVir = 0
                m_iControleCalendriersOpa = 0
                m_iDecalageDateAnterieurOpa = 0
                m_iDecalageDateEgaleOpa = 0
                m_iControleValDateVir = 0
            End If


            ' The recordset is closed on the success path; the Catch closes it only if it is still
            ' open.
            objRs.Close()
            objRs = Nothing

            Load = True

        Catch ex As Exception
            ' Cleanup for a failure at any step: the recordset is still Nothing if Execute itself
            ' failed, hence the check before closing it.
            If (objRs Is Nothing = False) Then
                If objRs.State = ObjectStateEnum.adStateOpen Then objRs.Close()
                objRs = Nothing
            End If

            If (objCommand Is Nothing = False) Then
                objCommand = Nothing
            End If

            Load = False
        End Try

    End Function
End Class

''' <summary>
''' Pairs a calendar name with its loaded Calendrier so CalendrierLoaded can look it up by name.
''' </summary>
Public Class CalendrierItem
    '---------------------------------------------------------------------
    '- Class      : CalendrierItem
    '- Description: Calendrier charge avec son nom
    '---------------------------------------------------------------------
    Public m_Name As String
    Public m_Cal As Calendrier
End Class
''' <summary>
''' Cache of loaded calendars kept as a list in insertion order; lookups are linear scans over it.
''' </summary>
Public Class CalendrierLoaded
    '---------------------------------------------------------------------
    '- Class      : CalendrierLoaded
    '- Description: Tableau des calendriers charges en memoire
    '---------------------------------------------------------------------

    Public m_arrCals As New System.Collections.ArrayList

    ''' <summary>
    ''' Wraps the name and calendar in a new CalendrierItem and appends it without checking for an
    ''' existing entry, so the same name can be stored twice; it always returns True.
    ''' </summary>
    Public Function Add(ByVal Name As String, ByRef pCal As Calendrier) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : Add
        '- Description    : Ajout d un calendrier au tableau des calendriers charges
        '- Valeur Retour  : True = Ok
        '- Parametres     : Name = Nom du calendrier
        '-                  pCal = Le calendrier a ajouter
        '---------------------------------------------------------------------


        Dim pItem As New CalendrierItem
        '-> Creation de l'item du calendrier <-
        pItem.m_Name = Name
        ' Calendrier is a class, so the cache holds a reference and later changes to that object
        ' are seen through the cache.
        pItem.m_Cal = pCal
        '-> Ajout du calendrier a la collection <-
        Me.m_arrCals.Add(pItem)
        Add = True
    End Function
    ''' <summary>
    ''' Scans items in the order they were added and returns on the first name match, so with
    ''' duplicate names the earliest entry wins. pCal is written only on a match and is left
    ''' unchanged when False is returned.
    ''' </summary>
    Public Function Find(ByVal Name As String, ByRef pCal As Calendrier) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : Find
        '- Description    : Recherche dans le tableau des calendriers charges
        '- Valeur Retour  : True = Ok
        '- Parametres     : Name = Nom du calendrier
        '-                  pCal = Le calendrier a etre trouve
        '---------------------------------------------------------------------

        For Each pItem As CalendrierItem In Me.m_arrCals
            '-> Recherche du calendier name <-
            If pItem.m_Name = Name Then
                '-> Calendier trouvé <-
                pCal = pItem.m_Cal
                Find = True
                Exit Function
            End If
        Next
        Find = False

    End Function
End Class
''' <summary>
''' Working-day calendar: a non-zero closed flag per weekday marks that day as non-working, and
''' m_arrJourFeries lists holidays that CheckDate reads in month, day pairs.
''' </summary>
Public Class Calendrier
    '---------------------------------------------------------------------
    '- Module         : Calendrier
    '---------------------------------------------------------------------

    Public m_bLoaded As Boolean = False
    Public m_iAnnee As Integer
    ' Lundi
    Public m_iLundiChome As Integer
    ''' <summary>
    ''' Load fills a start and end time for each weekday; the shifting in CheckDate depends on the
    ''' closed flags alone.
    ''' </summary>
    Public m_dtLundiDebut As Date
    Public m_dtLundiFin As Date
    ' Mardi
    Public m_iMardiChome As Integer
    Public m_dtMardiDebut As Date
    Public m_dtMardiFin As Date
    ' Mecredi
    Public m_iMercrediChome As Integer
    Public m_dtMercrediDebut As Date
    Public m_dtMercrediFin As Date
    ' Jeudi
    Public m_iJeudiChome As Integer
    Public m_dtJeudiDebut As Date
    Public m_dtJeudiFin As Date
    ' Vendredi
    Public m_iVendrediChome As Integer
    Public m_dtVendrediDebut As Date
    Public m_dtVendrediFin As Date
    ' Samedi
    Public m_iSamediChome As Integer
    Public m_dtSamediDebut As Date
    Public m_dtSamediFin As Date
    ' Dimanche
    Public m_iDimancheChome As Integer
    Public m_dtDimancheDebut As Date
    Public m_dtDimancheFin As Date
    '
    Public m_arrJourFeries As Array

    ''' <summary>
    ''' Reads the first CAL row whose NOM_CALENDRIER matches and copies the year, the seven weekday
    ''' closed flags and hours, and the holiday list. It returns True with m_bLoaded set when a row
    ''' is found, and False when none is found or any read throws.
    ''' </summary>
    Public Function Load(ByRef pConnection As ADODB.Connection, ByRef pCalName As String) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : Load
        '- Description    : Charge le calendrier du nom v_name dans la base de donnees
        '- Valeur Retour  : True = Ok
        '- Parametres     : pConnection = Connexion base de donnees
        '-                  pCalName = Nom du calendrier a charger
        '---------------------------------------------------------------------
        Dim s_SQL As String
        Dim adoCommand As New ADODB.Command
        Dim adoRs As ADODB.Recordset
        Dim b_Ok As Boolean = False
        '-> Ajout le 20/10/2004 <-
        '-> Positionnement du status load du calendrier <-
        m_bLoaded = False

        ' An empty name counts as success but leaves the calendar unloaded, so CheckDate then only
        ' counts plain days.
        If pCalName = "" Then
            Load = True
            Exit Function
        End If

        '-> Recherche du calendrier name <-
        adoRs = Nothing

        Try
            '-> Creation de l'objet recordset <-
            adoCommand.ActiveConnection = pConnection


            s_SQL = "select * from CAL where NOM_CALENDRIER=?"
            adoCommand.CommandText = s_SQL
            ' The name is bound to the ? marker, with the size kept at least 1 and Nothing
            ' replaced by an empty string.
            adoCommand.Parameters.Append(adoCommand.CreateParameter("NOM_CALENDRIER", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pCalName)), If(pCalName, "")))
            adoRs = adoCommand.Execute
            If adoRs.EOF = False Then
                '-> Creation du calendrier <-
                m_iAnnee = CInt(adoRs.Fields("ANNEE").Value)
                m_iLundiChome = CInt(adoRs.Fields("CHOME_LUNDI").Value)
                m_dtLundiDebut = CDate(adoRs.Fields("HR_DEBUT_LUNDI").Value)
                m_dtLundiFin = CDate(adoRs.Fields("HR_FIN_LUNDI").Value)
                m_iMardiChome = CInt(adoRs.Fields("CHOME_MARDI").Value)
                m_dtMardiDebut = CDate(adoRs.Fields("HR_DEBUT_MARDI").Value)
                m_dtMardiFin = CDate(adoRs.Fields("HR_FIN_MARDI").Value)
                m_iMercrediChome = CInt(adoRs.Fields("CHOME_MERCREDI").Value)
                m_dtMercrediDebut = CDate(adoRs.Fields("HR_DEBUT_MERCREDI").Value)
                m_dtMercrediFin = CDate(adoRs.Fields("HR_FIN_MERCREDI").Value)
                m_iJeudiChome = CInt(adoRs.Fields("CHOME_JEUDI").Value)
                m_dtJeudiDebut = CDate(adoRs.Fields("HR_DEBUT_JEUDI").Value)
                m_dtJeudiFin = CDate(adoRs.Fields("HR_FIN_JEUDI").Value)
                m_iVendrediChome = CInt(adoRs.Fields("CHOME_VENDREDI").Value)
                m_dtVendrediDebut = CDate(adoRs.Fields("HR_DEBUT_VENDREDI").Value)
                m_dtVendrediFin = CDate(adoRs.Fields("HR_FIN_VENDREDI").Value)
                m_iSamediChome = CInt(adoRs.Fields("CHOME_SAMEDI").Value)
                m_dtSamediDebut = CDate(adoRs.Fields("HR_DEBUT_SAMEDI").Value)
                m_dtSamediFin = CDate(adoRs.Fields("HR_FIN_SAMEDI").Value)
                m_iDimancheChome = CInt(adoRs.Fields("CHOME_DIMANCHE").Value)
                m_dtDimancheDebut = CDate(adoRs.Fields("HR_DEBUT_DIMANCHE").Value)
                m_dtDimancheFin = CDate(adoRs.Fields("HR_FIN_DIMANCHE").Value)
                '-> Manipulation des jour feries <-
                If (Convert.IsDBNull(adoRs.Fields("JCANNEE").Value) = False) Then
                    ' DirectCast succeeds only if the field value is already an array, such as the
                    ' byte array ADO returns for a binary column; anything else throws and Load
                    ' returns False.
                    m_arrJourFeries = DirectCast(adoRs.Fields("JCANNEE").Value, Array)
                Else
                    ' An empty array makes the holiday loop in CheckDate run zero times.
                    m_arrJourFeries = Array.CreateInstance(GetType(Byte), 0)
                End If
                b_Ok = True
                '-> Ajout le 20/10/2004 <-
                '-> Le calendrier a bien ete charge <-
                m_bLoaded = True

            End If

            adoRs.Close()
            adoRs = Nothing

            ' b_Ok stays False when no row matched, so a missing calendar returns False while the
            ' recordset is still closed normally.
            Load = b_Ok

        Catch ex As Exception
            If (adoRs Is Nothing = False) Then
                If adoRs.State = ObjectStateEnum.adStateOpen Then adoRs.Close()
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If

            Load = False
        End Try

    End Function
    ''' <summary>
    ''' Moves p_Date, p_StepAdd days at a time, off closed weekdays and listed holidays, then on by
    ''' p_AddDay further days, recursing after every single move so each new date is rechecked.
    ''' p_Date and p_AddDay are ByRef and shared by every frame, so inner calls use up p_AddDay and
    ''' outer frames find nothing left. Returns True if the date moved. Example: Saturday and Sunday
    ''' closed, step 1, p_AddDay 2, starting Friday: Saturday from the first added day, Sunday and
    ''' Monday from the weekday rule, then Tuesday for the second added day.
    ''' </summary>
    Public Function CheckDate(ByRef p_Date As Date, Optional ByRef p_AddDay As Integer = 0, Optional ByVal p_StepAdd As Integer = 1, Optional ByVal p_DateType As Integer = 3) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : CheckDate
        '- Description    : Controle la date d execution pour un calendrier
        '- Valeur Retour  : True = date decalee
        '- Parametres     : p_Date = date de verification
        '-                  p_AddDay = nombre de jours a decaler pour arriver sur un jour ouvre apres la date fournie
        '-                  p_StepAdd = increment a ajouter a la date, 1 = verifier les dates posterieures a la date ou plus-value au nombre de jours d excecution
        '-                                                           -1 = verifier les dates anterieures a la date
        '-                  p_DateType= type de date a ajouter  (1 = jour de la semaine si non chome )
        '-                                                      (2 = jour ferie )
        '-                                                      (3 = les deux types de date verifiables )
        '---------------------------------------------------------------------
        Dim I_Index As Integer
        Dim bAdd As Boolean = False
        '---------------------------------------------------------------------
        '- controle par les types de date
        '---------------------------------------------------------------------
        If ((p_DateType = 1 Or p_DateType = 3) And Me.m_bLoaded) Then
            ' Weekday rule, applied only for p_DateType 1 or 3 on a loaded calendar: a non-zero
            ' closed flag for the date's weekday moves the date one step and rechecks it.
            If (p_Date.DayOfWeek = DayOfWeek.Monday And Me.m_iLundiChome <> 0) Or
                (p_Date.DayOfWeek = DayOfWeek.Tuesday And Me.m_iMardiChome <> 0) Or
                (p_Date.DayOfWeek = DayOfWeek.Wednesday And Me.m_iMercrediChome <> 0) Or
                (p_Date.DayOfWeek = DayOfWeek.Thursday And Me.m_iJeudiChome <> 0) Or
                (p_Date.DayOfWeek = DayOfWeek.Friday And Me.m_iVendrediChome <> 0) Or
                (p_Date.DayOfWeek = DayOfWeek.Saturday And Me.m_iSamediChome <> 0) Or
                (p_Date.DayOfWeek = DayOfWeek.Sunday And Me.m_iDimancheChome <> 0) Then
                ' decalage de 1 pour controle chaque jour correct
                p_Date = p_Date.AddDays(p_StepAdd)
                ' The recursive call finishes every remaining check on the moved date, including
                ' any pending p_AddDay, before this frame continues.
                Me.CheckDate(p_Date, p_AddDay, p_StepAdd, p_DateType)
                bAdd = True
            End If

        End If

        ' Holiday rule for p_DateType 2 or 3; it tests the date left by the weekday rule and its
        ' recursion.
        If ((p_DateType = 2 Or p_DateType = 3) And Me.m_bLoaded) Then
            ' Steps by two because each holiday takes two entries, month then day; no year is
            ' stored, so a listed holiday matches in every year.
            For I_Index = 0 To Me.m_arrJourFeries.Length - 1 Step 2
                ' A 255, 255 pair marks the end of the used entries, and later pairs are ignored.
                If CByte(Me.m_arrJourFeries.GetValue(I_Index)) = 255 And CByte(Me.m_arrJourFeries.GetValue(I_Index + 1)) = 255 Then
                    Exit For
                End If
                ' On a match the date moves and is rechecked; the loop then tests the remaining
                ' pairs against the moved date, which the recursive call has already cleared.
                If p_Date.Month = CInt(Me.m_arrJourFeries.GetValue(I_Index)) And p_Date.Day = CInt(Me.m_arrJourFeries.GetValue(I_Index + 1)) Then
                    ' decalage de 1 pour controle chaque jour correct
                    p_Date = p_Date.AddDays(p_StepAdd)
                    Me.CheckDate(p_Date, p_AddDay, p_StepAdd, p_DateType)
                    bAdd = True
                End If
            Next
        End If
        '---------------------------------------------------------------------
        '-   Test sur le nombre de jour a decaler + possibilite de
        '- memoriser le decalage effectue (Boucle)
        '---------------------------------------------------------------------
        If p_AddDay <> 0 Then
            ' decalage de 1 pour controle chaque jour correct
            p_Date = p_Date.AddDays(p_StepAdd)
            ' Each added day moves one step and decrements the count before recursing, so closed
            ' days met on the way are skipped rather than counted. With m_bLoaded False only this
            ' counting runs, and p_AddDay becomes plain calendar days.
            p_AddDay -= 1
            Me.CheckDate(p_Date, p_AddDay, p_StepAdd, p_DateType)
            bAdd = True
        End If
        CheckDate = bAdd
    End Function

End Class
''' <summary>
''' Holds one cut-off time as text, loaded by one of three lookups, and moves a date that is today
''' to the next day once that time has passed.
''' </summary>
Public Class CutOffTimeRef
    '---------------------------------------------------------------------
    '- Module         : CutOffTimeRef
    '---------------------------------------------------------------------
    Public m_bLoaded As Boolean = False
    ''' <summary>
    ''' Expected as a two-digit hour, one separator character and two-digit minutes, the layout
    ''' CheckHour and CheckBankHour slice; a null database value becomes 23:59.
    ''' </summary>
    Public m_sCutOffTime As String

    ''' <summary>
    ''' Looks up COT_DEFINITION by its integer id, which is written straight into the SQL text. A
    ''' found row sets m_sCutOffTime and m_bLoaded and returns True; no row returns False.
    ''' </summary>
    Public Function LoadByID(ByRef pConnection As ADODB.Connection, ByRef pIDCOT As Integer) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : LoadByID
        '- Description    : Charge le cut off time dans la base de donnees
        '- Valeur Retour  : True = Ok
        '- Parametres     : pConnection = Connexion base de donnees
        '-                  pIDCOT = id du CutOffTime a chercher
        '---------------------------------------------------------------------
        Dim s_SQL As String
        Dim adoCommand As New ADODB.Command
        Dim adoRs As ADODB.Recordset
        Dim b_Ok As Boolean = False

        '-> Recherche du CutOffTime <-
        adoRs = Nothing

        ' Reset before querying so that a failed lookup leaves CheckHour and CheckBankHour
        ' inactive instead of using an earlier cut-off.
        m_bLoaded = False

        Try
            '-> Creation de l'objet recordset <-
            adoCommand.ActiveConnection = pConnection

            s_SQL = "select CUTOFFTIME from COT_DEFINITION where IDCOT=" & pIDCOT
            adoCommand.CommandText = s_SQL
            adoRs = adoCommand.Execute
            If adoRs.EOF = False Then

                '-> Attribution du cut off time <-
                If Convert.IsDBNull(adoRs.Fields("CUTOFFTIME").Value) = False Then
                    ' Trim removes surrounding spaces so the fixed positions sliced by CheckHour
                    ' fall on the hour and the minutes.
                    m_sCutOffTime = CType(adoRs.Fields("CUTOFFTIME").Value, String).Trim
                Else
                    ' A row with no value still counts as loaded, using the last minute of the day
                    ' as cut-off.
                    m_sCutOffTime = "23:59"
                End If

                b_Ok = True
                m_bLoaded = True

            End If

            adoRs.Close()
            adoRs = Nothing

            LoadByID = b_Ok

        Catch ex As Exception
            If (adoRs Is Nothing = False) Then
                If adoRs.State = ObjectStateEnum.adStateOpen Then adoRs.Close()
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If

            LoadByID = False
        End Try

    End Function
    ''' <summary>
    ''' Looks up the cut-off for one combination of VPNAME, transfer type, currency, payment
    ''' category and bank. The two integers are written into the SQL text and the three strings go
    ''' through ? markers.
    ''' </summary>
    Public Function LoadByUnique(ByRef pConnection As ADODB.Connection, ByRef pVPNAME As String, ByRef pVIR_TYPE As Integer, ByRef pIDCAT As Integer, ByRef pBANQUE As String, ByRef pDEVISE As String) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : LoadByUnique
        '- Description    : Charge le cut off time dans la base de donnees
        '- Valeur Retour  : True = Ok
        '- Parametres     : pConnection = Connexion base de donnees
        '-                  pVPNAME = VPNAME de la transaction
        '-                  pVIR_TYPE = type de transaction
        '-                  pIDCAT = id de la categorie de paiement
        '-                  pBANQUE = banque de la transaction
        '-                  pDEVISE = devise du virement
        '---------------------------------------------------------------------

        Dim s_SQL As String
        Dim adoCommand As New ADODB.Command
        Dim adoRs As ADODB.Recordset
        Dim b_Ok As Boolean = False

        '-> Recherche du CutOffTime <-
        adoRs = Nothing

        m_bLoaded = False

        Try
            '-> Creation de l'objet recordset <-
            adoCommand.ActiveConnection = pConnection

            s_SQL = "select CUTOFFTIME from COT_DEFINITION where VPNAME=? and VIR_TYPE=" & pVIR_TYPE & " and DEVISE=? and IDCAT=" & pIDCAT & " and BANQUE=?"
            adoCommand.CommandText = s_SQL
            ' ADO binds ? markers by position, so these appends must stay in the order VPNAME,
            ' DEVISE, BANQUE in which the markers appear in the SQL.
            adoCommand.Parameters.Append(adoCommand.CreateParameter("VPNAME", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pVPNAME)), If(pVPNAME, "")))
            adoCommand.Parameters.Append(adoCommand.CreateParameter("DEVISE", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pDEVISE)), If(pDEVISE, "")))
            adoCommand.Parameters.Append(adoCommand.CreateParameter("BANQUE", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pBANQUE)), If(pBANQUE, "")))
            adoRs = adoCommand.Execute
            ' Only the first matching row is read.
            If adoRs.EOF = False Then

                If Convert.IsDBNull(adoRs.Fields("CUTOFFTIME").Value) = False Then
                    m_sCutOffTime = CType(adoRs.Fields("CUTOFFTIME").Value, String).Trim
                Else
                    m_sCutOffTime = "23:59"
                End If

                b_Ok = True
                m_bLoaded = True

            End If

            adoRs.Close()
            adoRs = Nothing

            LoadByUnique = b_Ok

        Catch ex As Exception
            If (adoRs Is Nothing = False) Then
                If adoRs.State = ObjectStateEnum.adStateOpen Then adoRs.Close()
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If

            LoadByUnique = False
        End Try

    End Function

    ''' <summary>
    ''' Finds the transfer by id and left-joins the cut-off definition that matches its VPNAME,
    ''' type, currency, category and issuing bank. A transfer with no matching definition still
    ''' yields one row with a null CUTOFFTIME, so it loads the 23:59 default and returns True; only
    ''' an unknown transfer id returns False.
    ''' </summary>
    Public Function LoadByVIR(ByRef pConnection As ADODB.Connection, ByRef pIDTRSVIR As Integer) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : LoadByVIR
        '- Description    : Charge le cut off time d un virement dans la base de donnees
        '- Valeur Retour  : True = Ok
        '- Parametres     : pConnection = Connexion base de donnees
        '-                  pIDTRSVIR = id du virement
        '---------------------------------------------------------------------
        Dim s_SQL As String
        Dim adoCommand As New ADODB.Command
        Dim adoRs As ADODB.Recordset
        Dim b_Ok As Boolean = False

        '-> Recherche du CutOffTime <-
        adoRs = Nothing

        m_bLoaded = False

        Try
            '-> Creation de l'objet recordset <-
            adoCommand.ActiveConnection = pConnection

            s_SQL = "select COT_DEFINITION.CUTOFFTIME from VIR "
            s_SQL = s_SQL & " left outer join COT_DEFINITION on COT_DEFINITION.VPNAME=VIR.VPNAME and COT_DEFINITION.VIR_TYPE=VIR.VIR_TYPE"
            s_SQL = s_SQL & " and COT_DEFINITION.DEVISE=VIR.CURRENCY_AMOUNT and COT_DEFINITION.IDCAT=VIR.IDCAT and COT_DEFINITION.BANQUE=VIR.BANKEMET"
            ' The transfer id is an integer written directly into the SQL text, so no parameters
            ' are appended to this command.
            s_SQL = s_SQL & " where VIR.IDTRSVIR=" & pIDTRSVIR

            adoCommand.CommandText = s_SQL
            adoRs = adoCommand.Execute
            If adoRs.EOF = False Then

                If Convert.IsDBNull(adoRs.Fields("CUTOFFTIME").Value) = False Then
                    m_sCutOffTime = CType(adoRs.Fields("CUTOFFTIME").Value, String).Trim
                Else
                    m_sCutOffTime = "23:59"
                End If

                b_Ok = True
                m_bLoaded = True

            End If

            adoRs.Close()
            adoRs = Nothing

            LoadByVIR = b_Ok

        Catch ex As Exception
            If (adoRs Is Nothing = False) Then
                If adoRs.State = ObjectStateEnum.adStateOpen Then adoRs.Close()
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If

            LoadByVIR = False
        End Try

    End Function

    ''' <summary>
    ''' Moves p_Date one day forward when it is today and the current time has reached the cut-off.
    ''' Example with cut-off 17:30: at 17:45, or at exactly 17:30, the date becomes tomorrow and
    ''' True is returned; at 17:29, or for any other date, nothing changes. Returns False without
    ''' touching the date when no cut-off is loaded.
    ''' </summary>
    Public Function CheckHour(ByRef p_Date As Date) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : CheckHour
        '- Description    : Vérifie l'heure du cett off time, et incrément de un jour éventuellement
        '- Valeur Retour  : 
        '- Parametres     : p_Date : date
        '---------------------------------------------------------------------
        Dim i_CotHour As Integer
        Dim i_CotMin As Integer
        Dim now_date As Date
        Dim b_Add As Boolean

        ' The clock is read once, so the date, hour and minute tests all use the same instant.
        now_date = Date.Now
        If m_bLoaded = False Then
            CheckHour = False
            Exit Function
        End If

        b_Add = False

        ' Characters 0-1 give the hour and 3-4 the minutes; the separator at position 2 is
        ' skipped.
        i_CotHour = CType(Me.m_sCutOffTime.Substring(0, 2), Integer)
        i_CotMin = CType(Me.m_sCutOffTime.Substring(3, 2), Integer)

        ' now_date.Date carries a midnight time, so the comparison matches only when p_Date also
        ' has no time of day.
        If now_date.Date = p_Date AndAlso (now_date.Hour > i_CotHour Or (now_date.Hour = i_CotHour And now_date.Minute >= i_CotMin)) Then
            p_Date = p_Date.AddDays(1)
            b_Add = True
        End If

        CheckHour = b_Add
    End Function
    ''' <summary>
    ''' Same test as CheckHour, but first reads an hour offset DECAL_HO from the ENTITE row whose
    ''' VPNAME equals p_Bank and adds it to the cut-off hour. Example: cut-off 16:00 with offset 2
    ''' acts as 18:00. A missing row or any database error leaves the offset at 0, so the plain
    ''' cut-off applies.
    ''' </summary>
    Public Function CheckBankHour(ByRef pConnection As ADODB.Connection, ByRef p_Bank As String, ByRef p_Date As Date) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : CheckBankHour
        '- Description    : Vérifie l'heure du cett off time, et incrément de un jour éventuellement prend en compte le décalage set-on
        '- Valeur Retour  :
        '- Parametres     : pConnection : Connexion base de donnees
        '-                  p_Bank : banque emetteur du VIR pour le décalage HO
        '-                  p_Date : date
        '---------------------------------------------------------------------
        Dim i_CotHour As Integer
        Dim i_CotMin As Integer
        Dim now_date As Date
        Dim b_Add As Boolean
        Dim s_SQL As String
        Dim adoCommand As New ADODB.Command
        Dim adoRs As ADODB.Recordset
        Dim iDecalHO As Integer

        now_date = Date.Now
        If m_bLoaded = False Then
            CheckBankHour = False
            Exit Function
        End If

        b_Add = False
        iDecalHO = 0

        ' Récupération du décalage
        adoRs = Nothing
        Try
            adoCommand.ActiveConnection = pConnection
            s_SQL = "select DECAL_HO from ENTITE where VPNAME=?"
            adoCommand.CommandText = s_SQL
            ' The bank value is bound to the single VPNAME marker, with the size kept at least 1
            ' and Nothing replaced by an empty string.
            adoCommand.Parameters.Append(adoCommand.CreateParameter("VPNAME", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(p_Bank)), If(p_Bank, "")))
            adoRs = adoCommand.Execute
            If adoRs.EOF = False Then
                ' CInt on a null DECAL_HO throws; the Catch below swallows it and the offset stays
                ' 0.
                iDecalHO = CInt(adoRs.Fields("DECAL_HO").Value)
            End If
            adoRs.Close()
            adoRs = Nothing

            If (adoRs Is Nothing = False) Then
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If
        Catch ex As Exception
            ' Errors here are not reported to the caller; the check goes on with whatever offset
            ' was read.
            If (adoRs Is Nothing = False) Then
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If
        End Try

        ' The offset is added to the hour only, with no wrap past 23; an hour above 23 is never
        ' reached by the clock, so the date is then never moved.
        i_CotHour = CType(Me.m_sCutOffTime.Substring(0, 2), Integer) + iDecalHO
        i_CotMin = CType(Me.m_sCutOffTime.Substring(3, 2), Integer)

        If now_date.Date = p_Date AndAlso (now_date.Hour > i_CotHour Or (now_date.Hour = i_CotHour And now_date.Minute >= i_CotMin)) Then
            p_Date = p_Date.AddDays(1)
            b_Add = True
        End If

        CheckBankHour = b_Add


    End Function


End Class

''' <summary>
''' Holds the execution-date rule of one payment category for a VPNAME and issuing bank: a type, a
''' number of days and a direction.
''' </summary>
Public Class CategorieCondition
    '---------------------------------------------------------------------
    '- Module         : CategorieCondition
    '- Description    : Modification de la date d execution d un paiement
    '-                  en fonction de la categorie de paiement
    '---------------------------------------------------------------------

    Public m_iType As Integer
    Public m_iNbDays As Integer
    ''' <summary>
    ''' 1 when the category's TYPETRANS is 6 and -1 otherwise, the same forward and backward
    ''' convention as CheckDate's step argument; 0 when nothing was found.
    ''' </summary>
    Public m_iStepDir As Integer
    ''' <summary>
    ''' True only when one of the two queries in Load found a row.
    ''' </summary>
    Public m_bLoaded As Boolean = False

    ''' <summary>
    ''' First reads CAT_CONDITION for the VPNAME, category and bank, joined to CAT_TRANS_PAY for the
    ''' transaction type. If that finds nothing, it falls back to CAT_TRANS_PAY alone and uses type
    ''' 1 with zero days. Returns True whenever no exception occurs, even when neither query found a
    ''' row, so callers must read m_bLoaded to know whether values were set.
    ''' </summary>
    Public Function Load(ByRef pConnection As ADODB.Connection, ByRef pVPName As String, ByRef pIDCAT As Integer, ByRef pBANKEMET As String) As Boolean
        '---------------------------------------------------------------------
        '- Fonction       : Load
        '- Description    : Recupere les condition de calcul de la date d execution
        '- Valeur Retour  : True = Ok
        '- Parametres     : pConnection = Connexion base de donnees
        '-                  pVPName = Nom du projet
        '-                  pIDCAT = Identifiant du trigramme
        '-                  pBANKEMET = Banque emettrice
        '---------------------------------------------------------------------

        Dim s_SQL As String
        Dim adoCommand As New ADODB.Command
        Dim adoRs As ADODB.Recordset
        m_bLoaded = False
        adoRs = Nothing

        Try
            adoCommand.ActiveConnection = pConnection

            s_SQL = ""
            s_SQL = s_SQL & "select CAT_CONDITION.TYPE,CAT_CONDITION.NB_JOURS,CAT_TRANS_PAY.TYPETRANS"
            s_SQL = s_SQL & " from CAT_CONDITION"
            s_SQL = s_SQL & " left outer join CAT_TRANS_PAY on CAT_TRANS_PAY.IDCAT=CAT_CONDITION.IDCAT"
            s_SQL = s_SQL & " where CAT_CONDITION.VPNAME=?"
            s_SQL = s_SQL & " and CAT_CONDITION.IDCAT=" & pIDCAT
            s_SQL = s_SQL & " and CAT_CONDITION.BANQUE=?"
            adoCommand.CommandText = s_SQL
            ' Markers are bound in the order VPNAME then BANQUE, matching their order in the SQL.
            adoCommand.Parameters.Append(adoCommand.CreateParameter("VPNAME", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pVPName)), If(pVPName, "")))
            adoCommand.Parameters.Append(adoCommand.CreateParameter("BANQUE", DataTypeEnum.adVarChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(pBANKEMET)), If(pBANKEMET, "")))
            adoRs = adoCommand.Execute()
            If adoRs.EOF = False Then
                m_iType = CInt(adoRs.Fields("TYPE").Value)
                m_iNbDays = CInt(adoRs.Fields("NB_JOURS").Value)
                ' A null TYPETRANS, from the left join finding no CAT_TRANS_PAY row, is treated
                ' like any type other than 6; OrElse keeps CInt from running on that null.
                If Convert.IsDBNull(adoRs.Fields("TYPETRANS").Value) OrElse CInt(adoRs.Fields("TYPETRANS").Value) <> 6 Then
                    m_iStepDir = -1
                Else
                    m_iStepDir = 1
                End If
                m_bLoaded = True
            Else
                ' Values for the case with no condition row; the fallback query below may
                ' overwrite them.
                m_iType = -1
                m_iNbDays = 0
                m_iStepDir = 0
            End If
            adoRs.Close()
            adoRs = Nothing
            '-> Controle si condition chargee <-
            If m_bLoaded = False Then
                ' Fallback when no condition exists for this bank: only the category's transaction
                ' type is looked up.
                s_SQL = ""
                s_SQL = s_SQL & "select CAT_TRANS_PAY.TYPETRANS"
                s_SQL = s_SQL & " from CAT_TRANS_PAY"
                s_SQL = s_SQL & " where CAT_TRANS_PAY.VPNAME=?"
                s_SQL = s_SQL & " and CAT_TRANS_PAY.IDCAT=" & pIDCAT
                adoCommand.CommandText = s_SQL
                ' The command is reused: the VPNAME parameter stays for the single ? marker, and
                ' BANQUE is removed because the new SQL has no bank marker.
                adoCommand.Parameters.Delete("BANQUE")
                adoRs = adoCommand.Execute()
                If adoRs.EOF = False Then
                    If CInt(adoRs.Fields("TYPETRANS").Value) <> 6 Then
                        m_iStepDir = -1
                    Else
                        m_iStepDir = 1
                    End If
                    ' Default condition for a category with no explicit row: type 1 with no extra
                    ' days.
                    m_iType = 1
                    m_iNbDays = 0
                    m_bLoaded = True
                End If
                adoRs.Close()
                adoRs = Nothing
            End If

            Load = True

        Catch ex As Exception
            If (adoRs Is Nothing = False) Then
                If adoRs.State = ObjectStateEnum.adStateOpen Then adoRs.Close()
                adoRs = Nothing
            End If

            If (adoCommand Is Nothing = False) Then
                adoCommand = Nothing
            End If

            Load = False
        End Try


    End Function
End Class

''' <summary>
''' Paging and sorting request for a payment job list, with the filter criteria in a separate
''' object.
''' </summary>
Public Class PayJobListParams
    Public sortedcolumn As String
    Public sortorder As String
    Public pagesize As Integer
    Public currentpage As Integer
    Public filter As PayJobListFilter

End Class
''' <summary>
''' Filter criteria for the job list, all kept as strings, including dates and amounts.
''' </summary>
Public Class PayJobListFilter
    Public idjob As String
    Public statusjob As String
    Public periodjob As String
    Public trntype As String
    Public payoraccount As String
    Public payeaccount As String
    Public execdatefrom As String
    Public execdateto As String
    Public trnamount1type As String
    Public trnamount1 As String
    Public trnamount2type As String
    Public trnamount2 As String
    Public payor As String
    Public paye As String
    Public debbic As String
    Public trnref As String
    Public trnamountcurr As String
    Public urgent As String
    Public motif As String


End Class
''' <summary>
''' Summary of one payment job: status code, error text, creation and relaunch details, and
''' transaction counts.
''' </summary>
Public Class PayJob
    Public idjob As String
    Public status As Integer
    Public joberror As String
    Public datecrea As String
    Public nbrtrn As Long
    Public idfic As Long
    Public userrelaunch As String
    Public daterelaunch As String
    Public nbrtrnfile As Long
End Class
''' <summary>
''' One payment transaction; the execution date is kept as text while the amount is a Decimal.
''' </summary>
Public Class PayTrn
    Public idtrs As Long
    Public typetrs As Integer
    Public ref As String
    Public bicbank As String
    Public payor As String
    Public cptepayor As String
    Public paye As String
    Public cptepaye As String
    Public dateexec As String
    Public amount As Decimal
    Public currency As String
    Public urgt As Integer
    Public motif As String
End Class
''' <summary>
''' Paging and sorting request for a payment security job list, shaped like PayJobListParams but
''' with its own filter type.
''' </summary>
Public Class PaySecJobListParams
    Public sortedcolumn As String
    Public sortorder As String
    Public pagesize As Integer
    Public currentpage As Integer
    Public filter As PaySecJobListFilter

End Class
Public Class PaySecJobListFilter
    Public idjob As String
    Public statusjob As String
    Public periodjob As String
    Public ctrlmodel As String
    Public provider As String
End Class
''' <summary>
''' Count of transactions sharing one status, used as an element of PaySecJob.trnstatus.
''' </summary>
Public Class PaySecTrnStatus
    Public status As String
    Public nbrtrn As Long
End Class
''' <summary>
''' Payment security job summary with a per-status count of its transactions in trnstatus, which is
''' Nothing until a list is assigned.
''' </summary>
Public Class PaySecJob
    Public idjob As String
    Public status As Integer
    Public joberror As String
    Public datecrea As String
    Public nbrtrn As Long
    Public provider As String
    Public trnstatus As List(Of PaySecTrnStatus)
End Class

''' <summary>
''' Data carrier with seven string properties, each backed by a private field that starts as an
''' empty string and is replaced by the constructor.
''' </summary>
Public Class ExistPostGenData

    'Clase que encapsula los datos necesarios
    'para retomar una generación ya realizada

    Private m_strBankEmet As String = ""
    Private m_strParties As String = ""
    Private m_strProfilName As String = ""
    Private m_strIdJob As String = ""
    Private m_strPayMode As String = ""
    Private m_strFinalFileBase64Zip As String = ""
    Private m_strCorrFileID As String = ""

    ''' <summary>
    ''' Takes all seven values in one call; p_strFinalFileZipData is stored as FinalFileBase64Zip,
    ''' and a Nothing argument replaces the empty default.
    ''' </summary>
    Public Sub New(ByVal p_strBankEmet As String, ByVal p_strParties As String, ByVal p_strProfilName As String, ByVal p_strIdJob As String, ByVal p_strPayMode As String, ByVal p_strFinalFileZipData As String, ByVal p_strCorrFileID As String)
        m_strBankEmet = p_strBankEmet
        m_strParties = p_strParties
        m_strProfilName = p_strProfilName
        m_strIdJob = p_strIdJob
        m_strPayMode = p_strPayMode
        m_strFinalFileBase64Zip = p_strFinalFileZipData
        m_strCorrFileID = p_strCorrFileID
    End Sub

    ''' <summary>
    ''' Each property is a plain get and set over its field with no validation, so values can also
    ''' be changed after construction.
    ''' </summary>
    Public Property BankEmet As String
        Get
            Return m_strBankEmet
        End Get
        Set(value As String)
            m_strBankEmet = value
        End Set
    End Property
    Public Property Parties As String
        Get
            Return m_strParties
        End Get
        Set(value As String)
            m_strParties = value
        End Set
    End Property
    Public Property ProfilName As String
        Get
            Return m_strProfilName
        End Get
        Set(value As String)
            m_strProfilName = value
        End Set
    End Property
    Public Property IdJob As String
        Get
            Return m_strIdJob
        End Get
        Set(value As String)
            m_strIdJob = value
        End Set
    End Property
    Public Property PayMode As String
        Get
            Return m_strPayMode
        End Get
        Set(value As String)
            m_strPayMode = value
        End Set
    End Property
    Public Property FinalFileBase64Zip As String
        Get
            Return m_strFinalFileBase64Zip
        End Get
        Set(value As String)
            m_strFinalFileBase64Zip = value
        End Set
    End Property
    Public Property CorrFileID As String
        Get
            Return m_strCorrFileID
        End Get
        Set(value As String)
            m_strCorrFileID = value
        End Set
    End Property

End Class
