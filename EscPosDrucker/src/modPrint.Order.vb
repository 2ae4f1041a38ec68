' Prints an order slip for one table, for the kitchen or the counter, listing only the item
' quantities not yet counted as printed. PrintOrder first reads the table's data, then loads the
' new items into a ListView that serves as an in-memory table, merging neighbouring identical rows
' when CombineZwischenrechnung is 1. It then picks one printer's settings from the DRUCKER section
' and sends the whole slip as a single ESC/POS byte string through RawPrinterHelper. The slip
' number in GLOBAL/Bonnummer is read and increased by one for the title. It is written back only
' after the print job has been opened and ended without an exception.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text

Partial Module modPrint
    ''' <summary>
    ''' Druckt die neuen Artikel eines Tisches als Bestellbon
    ''' </summary>
    Public Sub PrintOrder(ByVal strTischNr As String, ByVal strPrinter As String, ByVal intArtikelMode As Integer, ByVal strKassenID As String)
        ' intArtikelMode drives both the slip title and the tpMode filter of the item query.
        ' strKassenID is only used for the table lookup and the staff name. An empty strTischNr
        ' makes the method do nothing after reading the settings.
        Dim strPrintername As String = ""
        Dim strInitializes As String = ""
        Dim strCutter As String = ""
        Dim strCashDraw As String = ""
        Dim strFont As String = ""
        Dim strTitleFont As String = ""
        Dim strLinefeed As String = ""
        Dim strLine As String = ""
        Dim strDoubleLine As String = ""
        Dim strSpace As String = ""
        Dim strDruckTEXT As String = ""
        Dim strTEXT As String = ""
        Dim strLogoZeile As String = ""
        Dim intPaper As Integer = 0
        Dim intLogoVorne As Integer = 0
        Dim intModusLogoVorne As Integer
        Dim intLogoUnten As Integer = 0
        Dim intModusLogoUnten As Integer
        Dim strTitle As String = ""
        Dim strBonNr As String = ""
        Dim strTischPrint As String = ""
        Dim intZutatenSaldoPrint As Integer = 0
        Dim intBeilagenSaldoPrint As Integer = 0
        Dim strBedienerName As String = ""
        Dim intBedienerID As Integer
        Dim dblKundenRabatt As Double = 0
        Dim strTischEbene As String = ""
        Dim strBPBezeichnung As String = ""
        Dim strBPBestellZeit As String = ""
        Dim intBonDrucker As Integer = 0
        Dim lngReturn As Long
        Dim intBPPreis As Double
        Dim intBPEbenID As Integer = 0
        Dim intBPBedienerID As Integer = 0
        Dim hPrinter As Long
        Dim lngOkBytesWritten As Long
        Dim strPufferArray() As String
        Dim strPufferArray2() As String
        Dim intCombineZwischenrechnung As Integer = 0
        Dim strBPLastGang As String = ""
        Dim strBPTischNr As String = ""
        Dim strBPSitz As String = ""
        Dim dblBPVol As Double = 0
        Dim strBPPrice As String = ""
        Dim strBPID As String = ""
        Dim strBPPLU As String = ""
        Dim strBPGang As String = ""
        Dim strBPName As String = ""
        Dim strBPZutaten As String = ""
        Dim strBPBeilage As String = ""
        Dim strBPHash As String = ""
        Dim strBPZwischenTitle As String = ""
        Dim strBonNumberTitle As String = ""

        ' The stored slip number plus one is the number shown in the title and later saved.
        ' Example: a stored 41 prints "Bestellung-Küche 42" and writes 42 back. An empty or
        ' non-numeric setting makes CDbl throw before anything is printed.
        strBonNumberTitle = CStr(CDbl(INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", "")) + 1)

        ' Each of these GLOBAL settings must hold a number. CInt throws on an empty or non-numeric
        ' value, and nothing in this method catches it here.
        intZutatenSaldoPrint = CInt(INI_ReadValueFromSettFile("GLOBAL", "ZutatenSaldoPrint", ""))
        intBeilagenSaldoPrint = CInt(INI_ReadValueFromSettFile("GLOBAL", "BeilagenSaldoPrint", ""))
        intCombineZwischenrechnung = CInt(INI_ReadValueFromSettFile("GLOBAL", "CombineZwischenrechnung", ""))
        ' These three flags are compared with 1 in the print loop: course headings, seat column
        ' and a price line under each item.
        Dim intTischGangVisible As Integer = CInt(INI_ReadValueFromSettFile("GLOBAL", "GangVisible", ""))
        Dim intTischSitzVisible As Integer = CInt(INI_ReadValueFromSettFile("GLOBAL", "SitzVisible", ""))
        Dim intTischArtikelPreisVisible As Integer = CInt(INI_ReadValueFromSettFile("GLOBAL", "SaldoPreis", ""))

        ' Any mode other than 1 or 2 leaves the title empty, while the item query still filters by
        ' that mode.
        Select Case intArtikelMode
            Case 1
                ' Küchenberich
                strTitle = "Bestellung-Küche " & strBonNumberTitle
            Case 2
                ' Thekenbericht
                strTitle = "Bestellung-Theke " & strBonNumberTitle
        End Select

        Dim cmd As OleDbCommand
        Dim rs As OleDbDataReader

        ' One connection is shared by both queries and is opened and closed around each of them.
        Dim con As OleDbConnection = DBHelper.GetConnection()

        ' Without a table number nothing is queried or printed, and the slip number is not
        ' increased.
        If Not strTischNr = "" Then
            ' Daten zum Bestelltisch
            Dim rowscountTable As Integer = 0
            Try
                ' OleDb binds parameters by position, not by name, so the AddWithValue calls must
                ' stay in the order of the question marks.
                cmd = New OleDbCommand("SELECT * FROM TBL_TISCHE WHERE KassenID = ? AND TischNr = ?", con)
                cmd.Parameters.AddWithValue("@KassenID", If(strKassenID, ""))
                ' A non-numeric table number makes CDbl throw here. The catch below then leaves
                ' all table values at their defaults.
                cmd.Parameters.AddWithValue("@TischNr", CDbl(strTischNr))

                con.Open()
                rs = cmd.ExecuteReader()

                ' If several rows match, the last one read wins. If none match, the printer mode,
                ' level, discount and staff ID all stay 0.
                Do While rs.Read()
                    intBonDrucker = IIf(IsDBNull(rs("settMode")), 0, rs("settMode"))
                    intBPEbenID = IIf(IsDBNull(rs("EbeneID")), 0, rs("EbeneID"))
                    dblKundenRabatt = IIf(IsDBNull(rs("KundenRabatt")), 0, rs("KundenRabatt"))
                    intBedienerID = IIf(IsDBNull(rs("PersonalID")), 0, rs("PersonalID"))
                    rowscountTable += 1
                Loop

                con.Close()
            Catch ex As Exception
                ' A failed table lookup only shows a message and closes the connection. The slip
                ' is still built with the default values.
                MessageBox.Show(Err.Description)
                con.Close()
            End Try
            cmd = Nothing
            rs = Nothing

            ' The header line comes from BonTitleText with the table number and level ID, and is
            ' printed in the title font at the top of the slip.
            strTischPrint = BonTitleText(strTischNr, intBPEbenID, 1)

            ' Bedienername zur ID
            If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
                ' With BedienerName set to "1" the staff name is looked up. Otherwise the numeric
                ' ID is printed, which is 0 when no table row was found.
                strBedienerName = setPersonalName(intBedienerID, 1, 1, strKassenID)
            Else
                strBedienerName = CStr(intBedienerID)
            End If

            ' Listview, die den Bestellvorgang anzeigt
            Dim lv As New ListView
            ' Both query variants return only the quantity not yet printed, tpProdVol minus
            ' tpBestellPrint, and drop rows where that is zero or less. Example: 5 ordered and 3
            ' printed gives tpNewVol 2. Rows with PLU GSA are excluded.
            Dim tempSQL As String = ""
            ' Merging only compares each row with the one before it, so the combine query sorts by
            ' course, seat, name, price, ingredients and side dishes to put identical items next
            ' to each other. Without merging the rows keep their ID order.
            If intCombineZwischenrechnung = 1 Then
                tempSQL = "SELECT [ID], tpPLU, tpSitzplatz, tpGang, tpProdName, (tpProdVol - tpBestellPrint) as tpNewVol, tpProdPrice, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = ? AND tpPLU <> 'GSA' AND tpMode = " & intArtikelMode & " AND (tpProdVol - tpBestellPrint) > 0 ORDER BY tpGang ASC, tpSitzplatz ASC, tpProdName ASC, tpProdPrice ASC, tpZutaten ASC, tpBeilage ASC"
            Else
                tempSQL = "SELECT [ID], tpPLU, tpSitzplatz, tpGang, tpProdName, (tpProdVol - tpBestellPrint) as tpNewVol, tpProdPrice, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = ? AND tpPLU <> 'GSA' AND tpMode = " & intArtikelMode & " AND (tpProdVol - tpBestellPrint) > 0 ORDER BY [ID] ASC"
            End If
            Try
                lv.Clear()
                lv.View = View.Details

                ' Column order is fixed and read by index in the print loop: 0 ID, 1 PLU or the
                ' ZT/BL marker, 2 seat, 3 course, 4 name or text, 5 quantity, 6 price.
                lv.Columns.Add("ID", 50, HorizontalAlignment.Left)
                lv.Columns.Add("PLU", 50, HorizontalAlignment.Left)
                lv.Columns.Add("Sitz", 50, HorizontalAlignment.Left)
                lv.Columns.Add("Gang", 50, HorizontalAlignment.Left)
                lv.Columns.Add("Name", 100, HorizontalAlignment.Left)
                lv.Columns.Add("Menge", 50, HorizontalAlignment.Left)
                lv.Columns.Add("Preis", 100, HorizontalAlignment.Left)

                cmd = New OleDbCommand(tempSQL, con)
                ' The item rows are matched by tpBonID against the same numeric table number. This
                ' query has no KassenID condition.
                cmd.Parameters.AddWithValue("@tpBonID", CDbl(strTischNr))

                con.Open()
                ' The counter is reused here to tell the first accepted row from later ones in
                ' combine mode.
                rowscountTable = 0

                rs = cmd.ExecuteReader()

                Do While rs.Read()
                    ' Rows with an empty product name are skipped and are not counted.
                    If rs("tpProdName") <> "" Then

                        If intCombineZwischenrechnung = 1 Then
                            ' The first row only fills the buffer. Nothing is added to the list
                            ' until the next row differs or the loop ends.
                            If rowscountTable = 0 Then
                                strBPID = rs("ID").ToString
                                strBPPLU = rs("tpPLU").ToString
                                strBPSitz = rs("tpSitzplatz").ToString
                                strBPGang = rs("tpGang").ToString
                                strBPName = rs("tpProdName").ToString
                                dblBPVol = CDbl(rs("tpNewVol").ToString)
                                strBPPrice = rs("tpProdPrice").ToString
                                strBPZutaten = rs("tpZutaten").ToString
                                strBPBeilage = rs("tpBeilage").ToString
                            Else
                                ' Name, price, ingredients, side dishes, seat and course are
                                ' compared. A merged line keeps the ID and PLU of the first row in
                                ' its run. Example: quantities 2 and 1 of the same dish in a row
                                ' give one line with quantity 3.
                                If strBPName = rs("tpProdName").ToString And strBPPrice = rs("tpProdPrice").ToString And
                                        strBPZutaten = rs("tpZutaten").ToString And strBPBeilage = rs("tpBeilage").ToString And
                                        strBPSitz = rs("tpSitzplatz").ToString And strBPGang = rs("tpGang").ToString Then
                                    dblBPVol += CDbl(rs("tpNewVol").ToString)
                                Else
                                    ' When the current row differs, the buffered run is written as
                                    ' one item row followed by its ingredient and side-dish rows.
                                    ' Then the current row becomes the new buffer.
                                    Dim lvi = lv.Items.Add(strBPID)
                                    lvi.SubItems.Add(strBPPLU)
                                    lvi.SubItems.Add(strBPSitz)
                                    lvi.SubItems.Add(strBPGang)
                                    lvi.SubItems.Add(strBPName)
                                    lvi.SubItems.Add(CStr(dblBPVol))
                                    lvi.SubItems.Add(strBPPrice)
                                    If Not strBPZutaten = "" Then
                                        ' Ingredients are comma-separated. Each trimmed entry is
                                        ' split into its first character and the rest before being
                                        ' passed to ZutatenFromID, so " A12" gives "A" and "12".
                                        ' The ZT marker in the PLU column lets the print loop
                                        ' recognise these rows.
                                        Dim strZutaten() As String = Split(strBPZutaten, ",")
                                        ' The inner loops reuse rowscountTable as their counter
                                        ' and leave it at 1 or more, so the first-row test above
                                        ' stays false for all later rows.
                                        For rowscountTable = 0 To UBound(strZutaten)
                                            Dim lvz = lv.Items.Add("")
                                            lvz.SubItems.Add("ZT")
                                            lvz.SubItems.Add("")
                                            lvz.SubItems.Add("")
                                            lvz.SubItems.Add(ZutatenFromID(Left(Trim(strZutaten(rowscountTable)), 1), Mid(Trim(strZutaten(rowscountTable)), 2)))
                                            lvz.SubItems.Add("")
                                            lvz.SubItems.Add("")
                                        Next
                                    End If
                                    If Not strBPBeilage = "" Then
                                        ' Side dishes are separated by "##" and each becomes its
                                        ' own row prefixed with "BL: ". For example, "Reis##Salat"
                                        ' gives two rows.
                                        Dim strBeilagen() As String = Split(strBPBeilage, "##")
                                        For rowscountTable = 0 To UBound(strBeilagen)
                                            Dim lvz = lv.Items.Add("")
                                            lvz.SubItems.Add("BL")
                                            lvz.SubItems.Add("")
                                            lvz.SubItems.Add("")
                                            lvz.SubItems.Add("BL: " & strBeilagen(rowscountTable))
                                            lvz.SubItems.Add("")
                                            lvz.SubItems.Add("")
                                        Next
                                    End If
                                    ' The row that ended the previous run starts the next one,
                                    ' with its own quantity.
                                    strBPID = rs("ID").ToString
                                    strBPPLU = rs("tpPLU").ToString
                                    strBPSitz = rs("tpSitzplatz").ToString
                                    strBPGang = rs("tpGang").ToString
                                    strBPName = rs("tpProdName").ToString
                                    dblBPVol = CDbl(rs("tpNewVol").ToString)
                                    strBPPrice = rs("tpProdPrice").ToString
                                    strBPZutaten = rs("tpZutaten").ToString
                                    strBPBeilage = rs("tpBeilage").ToString
                                End If
                            End If
                        Else
                            ' Daten der Listview befüllen
                            Dim lvi = lv.Items.Add(rs("ID").ToString)
                            lvi.SubItems.Add(rs("tpPLU").ToString)
                            lvi.SubItems.Add(rs("tpSitzplatz").ToString)
                            lvi.SubItems.Add(rs("tpGang").ToString)
                            lvi.SubItems.Add(rs("tpProdName").ToString)
                            lvi.SubItems.Add(rs("tpNewVol").ToString)
                            lvi.SubItems.Add(rs("tpProdPrice").ToString)
                            ' The buffer fields are only used as scratch here, so the final flush
                            ' below never fires in this mode.
                            strBPZutaten = rs("tpZutaten").ToString
                            strBPBeilage = rs("tpBeilage").ToString

                            If Not strBPZutaten = "" Then
                                Dim strZutaten() As String = Split(strBPZutaten, ",")
                                For rowscountTable = 0 To UBound(strZutaten)
                                    Dim lvz = lv.Items.Add("")
                                    lvz.SubItems.Add("ZT")
                                    lvz.SubItems.Add("")
                                    lvz.SubItems.Add("")
                                    lvz.SubItems.Add(ZutatenFromID(Left(Trim(strZutaten(rowscountTable)), 1), Mid(Trim(strZutaten(rowscountTable)), 2)))
                                    lvz.SubItems.Add("")
                                    lvz.SubItems.Add("")
                                Next
                            End If
                            If Not strBPBeilage = "" Then
                                Dim strBeilagen() As String = Split(strBPBeilage, "##")
                                For rowscountTable = 0 To UBound(strBeilagen)
                                    Dim lvz = lv.Items.Add("")
                                    lvz.SubItems.Add("BL")
                                    lvz.SubItems.Add("")
                                    lvz.SubItems.Add("")
                                    lvz.SubItems.Add("BL: " & strBeilagen(rowscountTable))
                                    lvz.SubItems.Add("")
                                    lvz.SubItems.Add("")
                                Next
                            End If
                        End If
                        ' Only whether this is zero matters. It marks that at least one row has
                        ' been taken.
                        rowscountTable += 1
                    End If
                Loop

                con.Close()
                ' The last run is never flushed inside the loop, so it is added here. strBPName is
                ' set only in combine mode, and only when some row was read.
                If Not strBPName = "" Then
                    If intCombineZwischenrechnung = 1 Then
                        Dim lvi = lv.Items.Add(strBPID)
                        lvi.SubItems.Add(strBPPLU)
                        lvi.SubItems.Add(strBPSitz)
                        lvi.SubItems.Add(strBPGang)
                        lvi.SubItems.Add(strBPName)
                        lvi.SubItems.Add(CStr(dblBPVol))
                        lvi.SubItems.Add(strBPPrice)
                        If Not strBPZutaten = "" Then
                            Dim strZutaten() As String = Split(strBPZutaten, ",")
                            For rowscountTable = 0 To UBound(strZutaten)
                                Dim lvz = lv.Items.Add("")
                                lvz.SubItems.Add("ZT")
                                lvz.SubItems.Add("")
                                lvz.SubItems.Add("")
                                lvz.SubItems.Add(ZutatenFromID(Left(Trim(strZutaten(rowscountTable)), 1), Mid(Trim(strZutaten(rowscountTable)), 2)))
                                lvz.SubItems.Add("")
                                lvz.SubItems.Add("")
                            Next
                        End If
                        If Not strBPBeilage = "" Then
                            Dim strBeilagen() As String = Split(strBPBeilage, "##")
                            For rowscountTable = 0 To UBound(strBeilagen)
                                Dim lvz = lv.Items.Add("")
                                lvz.SubItems.Add("BL")
                                lvz.SubItems.Add("")
                                lvz.SubItems.Add("")
                                lvz.SubItems.Add("BL: " & strBeilagen(rowscountTable))
                                lvz.SubItems.Add("")
                                lvz.SubItems.Add("")
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ' A failure while reading items shows a message, and no slip is printed.
                MessageBox.Show(Err.Description)
                con.Close()
                Exit Sub
            End Try
            ' No new items means no slip is printed and the slip number stays unchanged.
            If Not lv.Items.Count >= 1 Then Exit Sub
            ' Connection Listview Ende
            ' Drucker Name wird festgelegt
            ' entsprechend wird Logo, Font und Papierbreite festgelegt
            Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
                Case "1"
                    ' Bon Drucker
                    strPrintername = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                    strInitializes = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                    strCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                    strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                    strFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                    strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                    strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                    ' Each numeric printer setting must be a number, or CInt throws before the
                    ' printer is opened.
                    intPaper = CInt(INI_ReadValueFromSettFile("DRUCKER", "BPPaper", ""))
                    intLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", ""))
                    intModusLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", ""))
                    intLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", ""))
                    intModusLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", ""))
                Case "2"
                    ' Küchendrucker
                    strPrintername = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                    strInitializes = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                    strCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                    strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                    strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                    strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                    strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                    intPaper = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPPaper", ""))
                    intLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", ""))
                    intModusLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", ""))
                    intLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", ""))
                    intModusLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", ""))
                Case "3"
                    ' Thekendrucker
                    strPrintername = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                    strInitializes = INI_ReadValueFromSettFile("DRUCKER", "TPInitializes", "")
                    strCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                    strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                    strFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                    strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                    strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                    intPaper = CInt(INI_ReadValueFromSettFile("DRUCKER", "TPPaper", ""))
                    intLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", ""))
                    intModusLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", ""))
                    intLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", ""))
                    intModusLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", ""))
                Case "4"
                    ' Küchendrucker2
                    strPrintername = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter2", "")
                    strInitializes = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes2", "")
                    strCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter2", "")
                    strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw2", "")
                    strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont2", "")
                    strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont2", "")
                    strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed2", "")
                    intPaper = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPPaper2", ""))
                    intLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne2", ""))
                    intModusLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne2", ""))
                    intLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten2", ""))
                    intModusLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten2", ""))
                Case "5"
                    ' Küchendrucker3
                    strPrintername = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter3", "")
                    strInitializes = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes3", "")
                    strCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter3", "")
                    strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw3", "")
                    strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont3", "")
                    strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont3", "")
                    strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed3", "")
                    intPaper = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPPaper3", ""))
                    intLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne3", ""))
                    intModusLogoVorne = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne3", ""))
                    intLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten3", ""))
                    intModusLogoUnten = CInt(INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten3", ""))
            End Select

            ' The paper setting is halved and increased by 4 to get the rule width in characters.
            ' Example: 80 gives 44 dashes. CInt rounds halves to even, so 75 gives 41.5, which
            ' becomes 42.
            intPaper = CInt(intPaper / 2 + 4)
            strLine = New String("-"c, intPaper)
            strDoubleLine = New String("="c, intPaper)
            strSpace = New String(" "c, 30)

            ' Bonbreite festlegen
            ' Font Normal festlegen

            ' Währung festlegen
            Dim strWaehrung = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
            Dim strSmWaehrung = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

            Dim intBonHeaderFont As Integer = 0
            Dim intBonContentFont As Integer = 0
            Dim intBonFooterFont As Integer = 0
            Dim strBonHeaderFile As String = ""
            Dim strBonFooterFile As String = ""
            Dim intBonPaperWidth As Integer = 0
            Dim intBonHeaderPosition As Integer = 0
            Dim intBonFooterPosition As Integer = 0
            ' Code page 1252 is used to read the header and footer text files.
            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

            intBonHeaderFont = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderFont", ""))
            intBonContentFont = CInt(INI_ReadValueFromSettFile("BON", "BonInhaltFont", ""))
            intBonFooterFont = CInt(INI_ReadValueFromSettFile("BON", "BonFooterFont", ""))
            ' The file names are relative to the program folder. A missing file throws here,
            ' outside any handler, before the printer is opened.
            strBonHeaderFile = File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), encoding)
            strBonFooterFile = File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), encoding)
            intBonPaperWidth = CInt(INI_ReadValueFromSettFile("BON", "BonWidth", ""))
            intBonHeaderPosition = CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
            intBonFooterPosition = CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))

            ' Positions 1 and 2 are swapped and 0 is kept. The same mapping is applied to the
            ' footer below.
            Select Case intBonHeaderPosition
                Case 0
                    intBonHeaderPosition = 0
                Case 1
                    intBonHeaderPosition = 2
                Case 2
                    intBonHeaderPosition = 1
            End Select

            Select Case intBonFooterPosition
                Case 0
                    intBonFooterPosition = 0
                Case 1
                    intBonFooterPosition = 2
                Case 2
                    intBonFooterPosition = 1
            End Select

            ' If the printer cannot be opened, the method returns without printing and without
            ' increasing the slip number.
            lngReturn = RawPrinterHelper.OpenPrinter(strPrintername, hPrinter, 0)
            If lngReturn = 0 Then
                Exit Sub
            End If
            ' The printer is ended and closed again also when building the slip fails.
            Try

                ' Everything from StartDocPrinter on is inside the Try, so the Finally always ends
                ' the page and document and closes the handle.
                Dim di As DOCINFO
                'Ohne den Vorspann geht's nicht!
                di.pDocName = "AAAAAA"
                di.pOutputFile = Nothing
                di.pDataType = Nothing

                ' The job is started at DOCINFO level 1 with no output file and no data type set.
                Dim lngDocID As Long = RawPrinterHelper.StartDocPrinter(hPrinter, 1, di)

                RawPrinterHelper.StartPagePrinter(hPrinter)

                ' Initialisierung des Printers
                Dim strPrintBuffer As String = ""
                ' The configured initialisation sequence goes first, converted by changeChar,
                ' before any fixed commands.
                strPrintBuffer = strPrintBuffer & changeChar(strInitializes)

                ' ESC = 1 selects the printer as the device that receives the data that follows.
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(61) & Chr(1)

                ' FS p prints a logo stored in the printer, using the configured number and mode.
                ' A logo number of 0 or less skips it.
                If intLogoVorne > 0 Then
                    strPrintBuffer = strPrintBuffer & Chr(28) & Chr(112) & Chr(intLogoVorne) & Chr(intModusLogoVorne)
                End If

                ' ESC a 0 sets left alignment, and ESC ! sets the print mode, here taken from the
                ' title-font setting after changeChar.
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(97) & Chr(0)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & changeChar(strTitleFont)
                strPrintBuffer = strPrintBuffer & ConvertToZeichen(strTischPrint) & vbLf

                ' Initialisierung des Printers
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & Chr(0)

                ' ESC d 1 feeds one extra line to separate the blocks.
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(100) & Chr(1)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & changeChar(strFont)
                ' The timestamp uses day.month.year with a 24-hour time and is followed by the
                ' configured line feed.
                strPrintBuffer = strPrintBuffer & ConvertToZeichen("Datum:") & " " & Date.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(strLinefeed)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(97) & Chr(0)
                ' Label and name are joined with no space between them.
                strPrintBuffer = strPrintBuffer & ConvertToZeichen("Bediener:") & ConvertToZeichen(strBedienerName) & changeChar(strLinefeed)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & Chr(0)

                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(100) & Chr(1)

                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(97) & Chr(0)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & changeChar(strTitleFont)
                ' Leading spaces are trimmed from the title, which is printed in the title font
                ' and followed by a dashed rule of the computed width.
                strPrintBuffer = strPrintBuffer & ConvertToZeichen(LTrim(strTitle)) & changeChar(strLinefeed)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & Chr(0)
                strPrintBuffer = strPrintBuffer & strLine & changeChar(strLinefeed)

                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(97) & Chr(0)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & changeChar(strFont)

                ' The loop reads the ListView columns by index. Column 1 tells item rows apart
                ' from the ZT ingredient rows and BL side-dish rows that follow each item.
                For rowscountTable = 0 To lv.Items.Count - 1
                    ' Rows marked GSA or GSR are never printed.
                    If Not lv.Items(rowscountTable).SubItems(1).Text = "GSA" And Not lv.Items(rowscountTable).SubItems(1).Text = "GSR" Then
                        If intTischGangVisible = 1 Then
                            If Not lv.Items(rowscountTable).SubItems(1).Text = "ZT" And Not lv.Items(rowscountTable).SubItems(1).Text = "BL" Then
                                ' Index 0 is always an item row, because supplementary rows follow
                                ' their item. On the first row, a heading is skipped when the
                                ' course is empty or "0". On later rows, a heading is printed when
                                ' the course changes and is not empty, and the remembered course
                                ' is updated even when it is empty. Example: courses 1, 1, 2 give
                                ' headings before the first and third items.
                                If rowscountTable = 0 Then
                                    strBPLastGang = lv.Items(rowscountTable).SubItems(3).Text
                                    If Not strBPLastGang = "" And Not strBPLastGang = "0" Then
                                        strPrintBuffer = strPrintBuffer & "     " & ConvertToZeichen("Gang: " & strBPLastGang) & changeChar(strLinefeed)
                                    End If
                                Else
                                    If Not strBPLastGang = lv.Items(rowscountTable).SubItems(3).Text Then
                                        If Not lv.Items(rowscountTable).SubItems(3).Text = "" Then
                                            strPrintBuffer = strPrintBuffer & "     " & ConvertToZeichen("Gang: " & lv.Items(rowscountTable).SubItems(3).Text) & changeChar(strLinefeed)
                                        End If
                                        strBPLastGang = lv.Items(rowscountTable).SubItems(3).Text
                                    End If
                                End If
                            End If
                        End If
                        ' FRTEXT rows print their text, indented by five spaces, with no quantity.
                        If lv.Items(rowscountTable).SubItems(1).Text = "FRTEXT" Then
                            strPrintBuffer = strPrintBuffer & "     " & ConvertToZeichen(lv.Items(rowscountTable).SubItems(4).Text) & changeChar(strLinefeed)
                        Else
                            ' A row with an empty name, such as an ingredient that resolved to
                            ' nothing, prints as an indented empty line.
                            If Not lv.Items(rowscountTable).SubItems(4).Text = "" Then
                                ' Ingredient and side-dish rows have an empty seat column, so they
                                ' always take the other branch.
                                If Not lv.Items(rowscountTable).SubItems(2).Text = "" And intTischSitzVisible = 1 Then
                                    ' If a seat is set and shown, the seat and the quantity are each
                                    ' right-aligned in two characters, and the name is cut to 30
                                    ' characters. Example: seat 3, quantity 2 gives " 3 2 x Name".
                                    ' Right keeps only the last two characters, so a quantity of 120
                                    ' prints as "20". No price is printed on this path.
                                    strPrintBuffer = strPrintBuffer & Right("  " & lv.Items(rowscountTable).SubItems(2).Text, 2) & Right("  " & lv.Items(rowscountTable).SubItems(5).Text, 2) & " x " & ConvertToZeichen(Left(lv.Items(rowscountTable).SubItems(4).Text, 30)) & changeChar(strLinefeed)
                                Else
                                    ' Without a seat, the quantity is right-aligned in two
                                    ' characters and the name is cut to 35 characters. Example:
                                    ' quantity 2 of "Pasta" gives " 2 x Pasta".
                                    If Not lv.Items(rowscountTable).SubItems(1).Text = "ZT" And Not lv.Items(rowscountTable).SubItems(1).Text = "BL" Then
                                        strPrintBuffer = strPrintBuffer & Right("  " & lv.Items(rowscountTable).SubItems(5).Text, 2) & " x " & ConvertToZeichen(Left(lv.Items(rowscountTable).SubItems(4).Text, 35)) & changeChar(strLinefeed)
                                        If intTischArtikelPreisVisible = 1 Then
                                            ' The price is formatted with grouping and two
                                            ' decimals in the current culture, then the small
                                            ' currency text is added. Example: 1234.5 prints as
                                            ' "1,234.50" in an English culture.
                                            strPrintBuffer = strPrintBuffer & "     " & Format(CDbl(lv.Items(rowscountTable).SubItems(6).Text), "#,##0.00;") & " " & ConvertToZeichen(strSmWaehrung) & changeChar(strLinefeed)
                                        End If
                                    End If
                                    ' Ingredient and side-dish lines appear only when their saldo
                                    ' flags are 1. They are indented and cut to 35 characters.
                                    If lv.Items(rowscountTable).SubItems(1).Text = "ZT" And intZutatenSaldoPrint = 1 Then
                                        strPrintBuffer = strPrintBuffer & "     " & ConvertToZeichen(Left(lv.Items(rowscountTable).SubItems(4).Text, 35)) & changeChar(strLinefeed)
                                    End If
                                    If lv.Items(rowscountTable).SubItems(1).Text = "BL" And intBeilagenSaldoPrint = 1 Then
                                        strPrintBuffer = strPrintBuffer & "     " & ConvertToZeichen(Left(lv.Items(rowscountTable).SubItems(4).Text, 35)) & changeChar(strLinefeed)
                                    End If
                                End If
                            Else
                                strPrintBuffer = strPrintBuffer & "     " & ConvertToZeichen(lv.Items(rowscountTable).SubItems(4).Text) & changeChar(strLinefeed)
                            End If
                        End If
                    End If
                Next

                ' The slip ends with normal mode, a dashed rule, one line feed and the configured
                ' cutter sequence.
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(33) & Chr(0)
                strPrintBuffer = strPrintBuffer & strLine & changeChar(strLinefeed)
                strPrintBuffer = strPrintBuffer & Chr(27) & Chr(100) & Chr(1)

                strPrintBuffer = strPrintBuffer & changeChar(strCutter)

                ' The whole slip goes out in one WritePrinter call, with the string's character
                ' count as its length.
                lngReturn = RawPrinterHelper.WritePrinter(hPrinter, strPrintBuffer, Len(strPrintBuffer), lngOkBytesWritten)
            Finally
                ' These run even when building the slip throws. In that case the exception then
                ' leaves the method, and the slip number is not written back.
                lngReturn = RawPrinterHelper.EndPagePrinter(hPrinter)
                lngReturn = RawPrinterHelper.EndDocPrinter(hPrinter)
                lngReturn = RawPrinterHelper.ClosePrinter(hPrinter)
            End Try
            ' Bonnummer +1
            INI_WriteValueToSettFile("GLOBAL", "Bonnummer", strBonNumberTitle)
        End If
    End Sub
End Module
