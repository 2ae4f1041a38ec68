' Inserts the records of one receipt into six tables through OleDb, one row per call: line items,
' tax splits per receipt and per line, payment entries, price-finding entries and TSE
' transactions. Each method follows the same sequence: get a connection from
' DBHelper.GetConnection, build a parameterized INSERT, open the connection, bind each argument in
' column order, execute, then close. The methods share no state, and each call opens and closes
' its own connection. Rows written by separate calls are therefore not grouped in one transaction,
' and rows already written stay in place if a later call throws.
Imports System.Data.OleDb

Partial Public Module modPrint


    ' * Save Bonpos
    Public Sub saveBonpos(Z_KASSE_ID As String, Z_ERSTELLUNG As String, Z_NR As Long, BON_ID As String, POS_ZEILE As String, GUTSCHEIN_NR As String, ARTIKELTEXT As String, POS_TERMINAL_ID As String, GV_TYP As String, GV_NAME As String, INHAUS As String, P_STORNO As String, AGENTUR_ID As Long, ART_NR As String, GTIN As String, WARENGR_ID As String, WARENGR As String, MENGE As Double, FAKTOR As Double, EINHEIT As String, STK_BR As Double, UST_SCHLUESSEL As Long, POS_BRUTTO As Double, POS_NETTO As Double, POS_UST As Double)
        ' The connection is fetched outside the Try, so an exception from DBHelper.GetConnection
        ' reaches the caller. Every later error closes the connection and reaches the caller too.
        Dim conn As OleDbConnection = DBHelper.GetConnection()

        Try
            ' OleDb binds parameters by position, not by name, so the @paramN names only mark the
            ' places. The AddWithValue calls below must stay in the same order as the column list,
            ' and adding or removing a column means editing both together.
            Dim cmd As OleDbCommand = New OleDbCommand("INSERT INTO Bonpos (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, POS_ZEILE, GUTSCHEIN_NR, ARTIKELTEXT, POS_TERMINAL_ID, GV_TYP, GV_NAME, INHAUS, P_STORNO, AGENTUR_ID, ART_NR, GTIN, WARENGR_ID, WARENGR, MENGE, FAKTOR, EINHEIT, STK_BR, UST_SCHLUESSEL, POS_BRUTTO, POS_NETTO, POS_UST) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10, @param11, @param12, @param13, @param14, @param15, @param16, @param17, @param18, @param19, @param20, @param21, @param22, @param23, @param24, @param25)", conn)
            conn.Open()

            ' IIf evaluates both branches and returns Object. For a String argument that is
            ' Nothing, the empty string is bound instead, so the column receives "" rather than
            ' NULL; with BON_ID = Nothing, an empty BON_ID is stored.
            cmd.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            ' Z_NR is a Long, and IsNothing on a value type is always False, so the 0 fallback is
            ' never taken: Z_NR = 0 and Z_NR = 42 are both bound exactly as passed. The same holds
            ' for the Long and Double arguments below.
            cmd.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            cmd.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd.Parameters.AddWithValue("@param5", IIf(IsNothing(POS_ZEILE), "", POS_ZEILE))
            cmd.Parameters.AddWithValue("@param6", IIf(IsNothing(GUTSCHEIN_NR), "", GUTSCHEIN_NR))
            cmd.Parameters.AddWithValue("@param7", IIf(IsNothing(ARTIKELTEXT), "", ARTIKELTEXT))
            cmd.Parameters.AddWithValue("@param8", IIf(IsNothing(POS_TERMINAL_ID), "", POS_TERMINAL_ID))

            cmd.Parameters.AddWithValue("@param9", IIf(IsNothing(GV_TYP), "", GV_TYP))
            cmd.Parameters.AddWithValue("@param10", IIf(IsNothing(GV_NAME), "", GV_NAME))
            cmd.Parameters.AddWithValue("@param11", IIf(IsNothing(INHAUS), "", INHAUS))
            cmd.Parameters.AddWithValue("@param12", IIf(IsNothing(P_STORNO), "", P_STORNO))
            cmd.Parameters.AddWithValue("@param13", IIf(IsNothing(AGENTUR_ID), 0, AGENTUR_ID))

            cmd.Parameters.AddWithValue("@param14", IIf(IsNothing(ART_NR), "", ART_NR))
            cmd.Parameters.AddWithValue("@param15", IIf(IsNothing(GTIN), "", GTIN))
            cmd.Parameters.AddWithValue("@param16", IIf(IsNothing(WARENGR_ID), "", WARENGR_ID))
            cmd.Parameters.AddWithValue("@param17", IIf(IsNothing(WARENGR), "", WARENGR))
            ' MENGE, FAKTOR and STK_BR are bound as the Doubles passed in, with no rounding here;
            ' with MENGE = 2.5 the parameter is 2.5.
            cmd.Parameters.AddWithValue("@param18", IIf(IsNothing(MENGE), 0, MENGE))
            cmd.Parameters.AddWithValue("@param19", IIf(IsNothing(FAKTOR), 0, FAKTOR))
            cmd.Parameters.AddWithValue("@param20", IIf(IsNothing(EINHEIT), "", EINHEIT))
            cmd.Parameters.AddWithValue("@param21", IIf(IsNothing(STK_BR), 0, STK_BR))

            cmd.Parameters.AddWithValue("@param22", IIf(IsNothing(UST_SCHLUESSEL), 0, UST_SCHLUESSEL))
            ' The gross, net and tax amounts are bound independently. Nothing here checks that
            ' POS_NETTO plus POS_UST equals POS_BRUTTO, so consistency is up to the caller.
            cmd.Parameters.AddWithValue("@param23", IIf(IsNothing(POS_BRUTTO), 0, POS_BRUTTO))
            cmd.Parameters.AddWithValue("@param24", IIf(IsNothing(POS_NETTO), 0, POS_NETTO))
            cmd.Parameters.AddWithValue("@param25", IIf(IsNothing(POS_UST), 0, POS_UST))

            ' Any failure here or in Open closes the connection and is passed on, so callers learn
            ' that the line item was not written.
            cmd.ExecuteNonQuery()

            conn.Close()

            cmd.Dispose()

        Catch ex As Exception
            conn.Close()
            ' A bare Throw rethrows the same exception with its original stack trace, so the
            ' caller sees the actual OleDb error rather than a wrapped one.
            Throw
        End Try

    End Sub


    ' * Save Bonkopf_USt
    Public Sub saveBonkopf_USt(Z_KASSE_ID As String, Z_ERSTELLUNG As String, Z_NR As Long, BON_ID As String, UST_SCHLUESSEL As Long, POS_BRUTTO As Double, POS_NETTO As Double, POS_UST As Double)
        Dim conn As OleDbConnection = DBHelper.GetConnection()

        Try
            ' Unlike Bonpos_USt, this insert has no POS_ZEILE column, so the row is identified
            ' only by the receipt fields and the tax key UST_SCHLUESSEL.
            Dim cmd As OleDbCommand = New OleDbCommand("INSERT INTO Bonkopf_USt (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, UST_SCHLUESSEL, POS_BRUTTO, POS_NETTO, POS_UST) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8)", conn)
            conn.Open()

            cmd.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            cmd.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            cmd.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd.Parameters.AddWithValue("@param5", IIf(IsNothing(UST_SCHLUESSEL), 0, UST_SCHLUESSEL))
            cmd.Parameters.AddWithValue("@param6", IIf(IsNothing(POS_BRUTTO), 0, POS_BRUTTO))
            cmd.Parameters.AddWithValue("@param7", IIf(IsNothing(POS_NETTO), 0, POS_NETTO))
            cmd.Parameters.AddWithValue("@param8", IIf(IsNothing(POS_UST), 0, POS_UST))


            cmd.ExecuteNonQuery()

            conn.Close()

            cmd.Dispose()

        Catch ex As Exception
            ' Whether Open, a binding or the insert failed, the connection is closed before the
            ' exception leaves the method.
            conn.Close()
            Throw
        End Try

    End Sub

    ' * Save Bonpos_USt
    Public Sub saveBonpos_USt(Z_KASSE_ID As String, Z_ERSTELLUNG As String, Z_NR As Long, BON_ID As String, POS_ZEILE As String, UST_SCHLUESSEL As Long, POS_BRUTTO As Double, POS_NETTO As Double, POS_UST As Double)
        Dim conn As OleDbConnection = DBHelper.GetConnection()

        Try
            ' Same shape as saveBonkopf_USt plus POS_ZEILE, which ties the tax split to one
            ' receipt line. POS_ZEILE is a String, so a Nothing line value is stored as an empty
            ' string.
            Dim cmd As OleDbCommand = New OleDbCommand("INSERT INTO Bonpos_USt (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, POS_ZEILE, UST_SCHLUESSEL, POS_BRUTTO, POS_NETTO, POS_UST) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9)", conn)
            conn.Open()

            cmd.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            cmd.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            cmd.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd.Parameters.AddWithValue("@param5", IIf(IsNothing(POS_ZEILE), "", POS_ZEILE))
            cmd.Parameters.AddWithValue("@param6", IIf(IsNothing(UST_SCHLUESSEL), 0, UST_SCHLUESSEL))
            cmd.Parameters.AddWithValue("@param7", IIf(IsNothing(POS_BRUTTO), 0, POS_BRUTTO))
            cmd.Parameters.AddWithValue("@param8", IIf(IsNothing(POS_NETTO), 0, POS_NETTO))
            cmd.Parameters.AddWithValue("@param9", IIf(IsNothing(POS_UST), 0, POS_UST))


            cmd.ExecuteNonQuery()

            conn.Close()

            cmd.Dispose()

        Catch ex As Exception
            conn.Close()
            Throw
        End Try

    End Sub

    ' * Save Bonkopf_Zahlarten
    Public Sub saveBonkopf_Zahlarten(Z_KASSE_ID As String, Z_ERSTELLUNG As String, Z_NR As Long, BON_ID As Long, ZAHLART_TYP As String, ZAHLART_NAME As String, ZAHLWAEH_CODE As String, ZAHLWAEH_BETRAG As Double, BASISWAEH_BETRAG As Double)
        Dim conn As OleDbConnection = DBHelper.GetConnection()

        Try
            ' Writes one payment entry with two amounts, ZAHLWAEH_BETRAG and BASISWAEH_BETRAG.
            ' Both are bound as passed, and no conversion or relation between them is computed
            ' here.
            Dim cmd As OleDbCommand = New OleDbCommand("INSERT INTO Bonkopf_Zahlarten (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, ZAHLART_TYP, ZAHLART_NAME, ZAHLWAEH_CODE, ZAHLWAEH_BETRAG, BASISWAEH_BETRAG) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9)", conn)
            conn.Open()

            cmd.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            cmd.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            ' BON_ID is a Long in this method, unlike the String BON_ID in the others, so the
            ' empty-string fallback is never used; with BON_ID = 17 the parameter is the Long 17.
            cmd.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd.Parameters.AddWithValue("@param5", IIf(IsNothing(ZAHLART_TYP), "", ZAHLART_TYP))
            cmd.Parameters.AddWithValue("@param6", IIf(IsNothing(ZAHLART_NAME), "", ZAHLART_NAME))
            cmd.Parameters.AddWithValue("@param7", IIf(IsNothing(ZAHLWAEH_CODE), "", ZAHLWAEH_CODE))
            cmd.Parameters.AddWithValue("@param8", IIf(IsNothing(ZAHLWAEH_BETRAG), 0, ZAHLWAEH_BETRAG))
            cmd.Parameters.AddWithValue("@param9", IIf(IsNothing(BASISWAEH_BETRAG), 0, BASISWAEH_BETRAG))


            cmd.ExecuteNonQuery()

            conn.Close()

            cmd.Dispose()

        Catch ex As Exception
            conn.Close()
            Throw
        End Try

    End Sub


    ' * Save Bonpos_Preisfindung
    Public Sub saveBonpos_Preisfindung(Z_KASSE_ID As String, Z_ERSTELLUNG As String, Z_NR As Long, BON_ID As String, POS_ZEILE As String, TYP As String, UST_SCHLUESSEL As Long, PF_BRUTTO As Double, PF_NETTO As Double, PF_UST As Double)
        Dim conn As OleDbConnection = DBHelper.GetConnection()

        Try
            ' The PF_ arguments are written into the POS_BRUTTO, POS_NETTO and POS_UST columns of
            ' Bonpos_Preisfindung. The mapping is by position, so PF_BRUTTO in @param8 lands in
            ' POS_BRUTTO.
            Dim cmd As OleDbCommand = New OleDbCommand("INSERT INTO Bonpos_Preisfindung (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, POS_ZEILE, TYP, UST_SCHLUESSEL, POS_BRUTTO, POS_NETTO, POS_UST) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10)", conn)
            conn.Open()

            cmd.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            cmd.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            cmd.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd.Parameters.AddWithValue("@param5", IIf(IsNothing(POS_ZEILE), "", POS_ZEILE))
            ' TYP is stored as given, or as an empty string when Nothing. No set of allowed values
            ' is checked here.
            cmd.Parameters.AddWithValue("@param6", IIf(IsNothing(TYP), "", TYP))
            cmd.Parameters.AddWithValue("@param7", IIf(IsNothing(UST_SCHLUESSEL), 0, UST_SCHLUESSEL))
            cmd.Parameters.AddWithValue("@param8", IIf(IsNothing(PF_BRUTTO), 0, PF_BRUTTO))
            cmd.Parameters.AddWithValue("@param9", IIf(IsNothing(PF_NETTO), 0, PF_NETTO))
            cmd.Parameters.AddWithValue("@param10", IIf(IsNothing(PF_UST), 0, PF_UST))

            cmd.ExecuteNonQuery()

            conn.Close()

            cmd.Dispose()

        Catch ex As Exception
            conn.Close()
            Throw
        End Try

    End Sub

    ' * Save TSE_Transaktionen
    Public Sub saveTSE_Transaktionen(Z_KASSE_ID As String, Z_ERSTELLUNG As String, Z_NR As Long, BON_ID As String, TSE_ID As Long, TSE_TANR As Long, TSE_TA_START As String, TSE_TA_ENDE As String, TSE_TA_VORGANGSART As String, TSE_TA_SIGZ As Long, TSE_TA_SIG As String, TSE_TA_FEHLER As String, TSE_TA_VORGANGSDATEN As String)
        ' Writes one signed transaction record per call. TSE_TA_SIG and TSE_TA_VORGANGSDATEN are
        ' written exactly as passed, without trimming or length checks. If a column cannot hold
        ' them, the insert fails and the error reaches the caller like any other.
        Dim conn As OleDbConnection = DBHelper.GetConnection()

        Try
            ' TSE_ID, TSE_TANR and TSE_TA_SIGZ are Long values bound as passed. TSE_TA_START and
            ' TSE_TA_ENDE arrive as Strings and are stored as text without parsing, so their
            ' format is whatever the caller produces.
            Dim cmd As OleDbCommand = New OleDbCommand("INSERT INTO TSE_Transaktionen (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, TSE_ID, TSE_TANR, TSE_TA_START, TSE_TA_ENDE, TSE_TA_VORGANGSART, TSE_TA_SIGZ, TSE_TA_SIG, TSE_TA_FEHLER, TSE_TA_VORGANGSDATEN) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10, @param11, @param12, @param13)", conn)
            conn.Open()

            cmd.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            cmd.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            cmd.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd.Parameters.AddWithValue("@param5", IIf(IsNothing(TSE_ID), 0, TSE_ID))
            cmd.Parameters.AddWithValue("@param6", IIf(IsNothing(TSE_TANR), 0, TSE_TANR))
            cmd.Parameters.AddWithValue("@param7", IIf(IsNothing(TSE_TA_START), "", TSE_TA_START))
            cmd.Parameters.AddWithValue("@param8", IIf(IsNothing(TSE_TA_ENDE), "", TSE_TA_ENDE))
            cmd.Parameters.AddWithValue("@param9", IIf(IsNothing(TSE_TA_VORGANGSART), "", TSE_TA_VORGANGSART))
            cmd.Parameters.AddWithValue("@param10", IIf(IsNothing(TSE_TA_SIGZ), 0, TSE_TA_SIGZ))
            cmd.Parameters.AddWithValue("@param11", IIf(IsNothing(TSE_TA_SIG), "", TSE_TA_SIG))
            ' TSE_TA_FEHLER is a String, so a Nothing value is recorded as an empty string, the
            ' same as an explicitly empty one; the stored rows cannot tell the two apart.
            cmd.Parameters.AddWithValue("@param12", IIf(IsNothing(TSE_TA_FEHLER), "", TSE_TA_FEHLER))
            cmd.Parameters.AddWithValue("@param13", IIf(IsNothing(TSE_TA_VORGANGSDATEN), "", TSE_TA_VORGANGSDATEN))

            cmd.ExecuteNonQuery()

            conn.Close()

            cmd.Dispose()

        Catch ex As Exception
            conn.Close()
            Throw
        End Try

    End Sub

End Module
