' Prints kitchen or counter order slips for one table on an ESC/POS printer by sending raw bytes
' to the Windows spooler. PrintTalon reads global and printer settings from the settings file and
' loads the table's level and staff from TBL_TISCHE. It then collects the order lines from
' TBL_TEMP that have not yet been slipped into an in-memory ListView, one row per unit, each
' followed by its ingredient (ZT) and side (BL) rows. It walks that list to build one command
' string in which each article gets its own cut slip, sends the string as a single raw print job,
' and stores the bon number it used.
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text
Imports System.Data.OleDb

Partial Public Module modPrint

    ''' <summary>
    ''' strTischNr is the table number and must parse as an integer for both queries. strPrinter
    ''' names the DRUCKER key whose value picks the printer profile. intArtikelMode filters TBL_TEMP
    ''' by tpMode. The call returns quietly when the table number is empty, when no unslipped lines
    ''' exist, or when the printer cannot be opened.
    ''' </summary>
    Public Sub PrintTalon(ByVal strTischNr As String, ByVal strPrinter As String, ByVal intArtikelMode As Integer)

        Dim strPrinterName As String = ""
        Dim strInitializes As String = ""
        Dim strCutter As String = ""
        Dim strCashDraw As String = ""
        Dim strFont As String = ""
        Dim strTitleFont As String = ""
        Dim strLinefeed As String = ""
        Dim intMaxPrintZeichen As Integer
        Dim intPaperWidth As Integer
        Dim intLogoVorne As Integer
        Dim intLogoModusVorne As Integer
        Dim intLogoUnten As Integer
        Dim intLogoModusUnten As Integer
        Dim intZutatenTalonPrint As Integer = 0
        Dim intBeilagenTalonPrint As Integer = 0
        Dim strPrintTyp As String
        Dim dblQty As Double = 0
        Dim outputText As String = ""
        Dim strLine As String = ""
        Dim intTischSettMode As Integer = 0
        Dim strTischTitel As String
        Dim intEbeneID As Integer = 0
        Dim intZutatCount As Integer = 0
        Dim dblZutatTax As Double
        Dim strZutatName As String = ""
        Dim intCombineZwischenrechnung As Integer = 0
        Dim strBeilagenText As String = ""
        Dim dblBeilagenTax As Double = 0
        Dim strBeilagenName As String = ""
        Dim strName As String = ""
        Dim strPLU As String = ""
        Dim strTax As String = ""
        Dim dblPrice As Double = 0
        Dim strPayButtonNR As String = ""
        Dim strPayButtonName As String = ""
        Dim strPayButtonLength As String = ""
        Dim strPayText As String = ""
        Dim strPayValue As String = ""
        Dim strZutaten As String()
        Dim strBeilagen As String()
        Dim strBonNrText As String = ""
        ' The bon number for this call is the stored last number plus one, e.g. stored 41 gives
        ' 42. It is written back only at the very end, so a call that stops early leaves the next
        ' call to use the same number.
        Dim strBonNr As String = (INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", "") + 1)
        Dim intGang As Integer
        Dim intSitz As Integer
        Dim intSaldoPreis As Integer

        ' The ZT and BL flags are compared with 1 when the slips are built: only then are
        ' ingredient and side rows printed under their article.
        intZutatenTalonPrint = INI_ReadValueFromSettFile("GLOBAL", "ZutatenTalonPrint", "")
        intBeilagenTalonPrint = INI_ReadValueFromSettFile("GLOBAL", "BeilagenTalonPrint", "")
        intCombineZwischenrechnung = INI_ReadValueFromSettFile("GLOBAL", "CombineZwischenrechnung", "")


        intGang = INI_ReadValueFromSettFile("GLOBAL", "GangVisible", "")
        intSitz = INI_ReadValueFromSettFile("GLOBAL", "SitzVisible", "")

        intSaldoPreis = INI_ReadValueFromSettFile("GLOBAL", "SaldoPreis", "")

        Select Case intArtikelMode
            Case 1
                strBonNrText = "Bestellung-Küche " & strBonNr
            Case 2
                strBonNrText = "Bestellung-Theke " & strBonNr
        End Select

        ' Both queries below share this connection, opening it before their read and closing it
        ' after.
        Dim connection As OleDbConnection = DBHelper.GetConnection()

        ' An empty table number ends the call before any database access.
        If strTischNr = "" Then Exit Sub
        Dim indx As Integer = 0
        Dim personName As String = ""
        Dim intPersonalID As Integer
        Dim command As OleDbCommand
        Dim reader As OleDbDataReader
        Dim strKassenID As String
        Dim dblKRabatt As Double

        ' Reads the table row. If several rows match, the values of the last one remain. CInt on a
        ' non-numeric table number throws here; the error is shown in a message box and the level
        ' and staff ID stay 0.
        Try
            command = New OleDbCommand("SELECT * FROM TBL_TISCHE WHERE TischNr = ?", connection)
            command.Parameters.AddWithValue("@TischNr", CInt(strTischNr))
            connection.Open()
            reader = command.ExecuteReader()
            Do While reader.Read
                ' IIf evaluates both branches, but reading a DBNull field only returns
                ' DBNull.Value, so the null check picks 0 (or "0" for the register ID) without
                ' error.
                intTischSettMode = IIf(IsDBNull(reader("settMode")), 0, reader("settMode"))
                intEbeneID = IIf(IsDBNull(reader("EbeneID")), 0, reader("EbeneID"))
                dblKRabatt = IIf(IsDBNull(reader("KundenRabatt")), 0, reader("KundenRabatt"))
                intPersonalID = IIf(IsDBNull(reader("PersonalID")), 0, reader("PersonalID"))
                strKassenID = IIf(IsDBNull(reader("KassenID")), "0", reader("KassenID"))
                indx += 1
            Loop

            connection.Close()

        Catch ex As Exception
            MessageBox.Show(Err.Description)
        End Try
        command = Nothing
        reader = Nothing

        ' The title line is built once from table number and level and is printed on every article
        ' slip.
        strTischTitel = BonTitleText(strTischNr, intEbeneID, 1)

        ' When BedienerName is "1", the staff name is looked up. Otherwise the numeric staff ID is
        ' printed as text, e.g. 7 prints as "7".
        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            personName = setPersonalName(intPersonalID, 1, 1, strKassenID)
        Else
            personName = intPersonalID
        End If


        ' The ListView is never shown and serves only as an ordered row buffer. Column 1 (PLU)
        ' also marks the row type: "ZT" and "BL" mark ingredient and side rows, and any other
        ' value is an article.
        Dim lvArtikelListe As New ListView

        Dim Query = ""
        ' tpNewVol is the quantity still to slip: the ordered volume minus what was already
        ' printed on order slips. Lines with nothing left and lines with PLU 'GSA' are skipped,
        ' and ORDER BY ID keeps entry order. OleDb fills the ? placeholders by position, so the
        ' parameters must be added in this order.
        Query = "SELECT [ID], tpPLU, tpProdName, (tpProdVol - tpBestellTalonPrint) as tpNewVol, tpProdPrice, tpProdTax, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = ? AND tpPLU <> 'GSA' AND tpMode = ? AND (tpProdVol - tpBestellTalonPrint) > 0 ORDER BY [ID] ASC"
        Try
            lvArtikelListe.Clear()
            lvArtikelListe.View = View.Details
            lvArtikelListe.Columns.Add("ID", 50, HorizontalAlignment.Left)
            lvArtikelListe.Columns.Add("PLU", 50, HorizontalAlignment.Left)
            lvArtikelListe.Columns.Add("Name", 100, HorizontalAlignment.Left)
            lvArtikelListe.Columns.Add("Menge", 50, HorizontalAlignment.Left)
            lvArtikelListe.Columns.Add("Preis", 100, HorizontalAlignment.Left)
            lvArtikelListe.Columns.Add("MwSt.", 50, HorizontalAlignment.Left)

            command = New OleDbCommand(Query, connection)
            command.Parameters.AddWithValue("@tpBonID", CInt(strTischNr))
            command.Parameters.AddWithValue("@tpMode", intArtikelMode)
            connection.Open()

            reader = command.ExecuteReader()
            Dim theVol As Integer
            indx = 0
            Do While reader.Read
                ' A line with more than one open unit is split into single rows with quantity "1",
                ' so each unit later gets its own slip. E.g. tpNewVol 3 gives three article rows,
                ' each followed by its own ZT and BL rows.
                If CDbl(reader("tpNewVol")) > 1 Then
                    ' Storing into an Integer rounds a fractional quantity, e.g. 2.5 becomes 2 and
                    ' 3.5 becomes 4, and that sets how many single rows are added.
                    theVol = CDbl(reader("tpNewVol"))
                    indx = 1
                    Do While indx <= theVol

                        Dim itmAL As ListViewItem = lvArtikelListe.Items.Add(reader("ID").ToString())
                        itmAL.SubItems.Add(reader("tpPLU").ToString())
                        itmAL.SubItems.Add(reader("tpProdName").ToString())
                        itmAL.SubItems.Add("1")
                        itmAL.SubItems.Add(reader("tpProdPrice").ToString())
                        itmAL.SubItems.Add(reader("tpProdTax").ToString())

                        ' tpZutaten is a comma list. Each trimmed entry is split into its first
                        ' character and the rest for ZutatenFromID, whose result is the printed
                        ' text; e.g. entry " A12" passes "A" and "12".
                        If reader("tpZutaten").ToString() <> "" Then
                            'get all ZT of this articles
                            strZutaten = Split(reader("tpZutaten").ToString(), ",")
                            For intZutatCount = 0 To UBound(strZutaten)

                                Dim itmZT As ListViewItem = lvArtikelListe.Items.Add("")
                                itmZT.SubItems.Add("ZT")
                                itmZT.SubItems.Add(ZutatenFromID(Left(Trim(strZutaten(intZutatCount)), 1), Mid(Trim(strZutaten(intZutatCount)), 2)))
                                itmZT.SubItems.Add("")
                                itmZT.SubItems.Add("")
                                itmZT.SubItems.Add("")
                            Next
                        End If

                        ' tpBeilage entries are separated by "##" and are printed as stored with a
                        ' "BL: " prefix, e.g. "Reis##Salat" gives two rows.
                        If reader("tpBeilage").ToString() <> "" Then
                            'get all BL of this articles
                            strBeilagen = Split(reader("tpBeilage").ToString(), "##")
                            For intZutatCount = 0 To UBound(strBeilagen)

                                Dim itmBL As ListViewItem = lvArtikelListe.Items.Add("")
                                itmBL.SubItems.Add("BL")
                                itmBL.SubItems.Add("BL: " & strBeilagen(intZutatCount))
                                itmBL.SubItems.Add("")
                                itmBL.SubItems.Add("")
                                itmBL.SubItems.Add("")
                            Next
                        End If

                        indx += 1
                    Loop
                Else
                    'Artikel
                    Dim itmAL As ListViewItem = lvArtikelListe.Items.Add(reader("ID").ToString())
                    ' A line with at most one open unit is copied as a single row that keeps its
                    ' remaining quantity. Its ZT and BL rows follow in the same way as in the
                    ' split case.
                    itmAL.SubItems.Add(reader("tpPLU").ToString())
                    itmAL.SubItems.Add(reader("tpProdName").ToString())
                    itmAL.SubItems.Add(reader("tpNewVol").ToString())
                    itmAL.SubItems.Add(reader("tpProdPrice").ToString())
                    itmAL.SubItems.Add(reader("tpProdTax").ToString())

                    'Zutaten
                    If reader("tpZutaten").ToString() <> "" Then
                        'get all ZT of this articles
                        strZutaten = Split(reader("tpZutaten").ToString(), ",")
                        For intZutatCount = 0 To UBound(strZutaten)

                            Dim itmZT As ListViewItem = lvArtikelListe.Items.Add("")
                            itmZT.SubItems.Add("ZT")
                            itmZT.SubItems.Add(ZutatenFromID(Left(Trim(strZutaten(intZutatCount)), 1), Mid(Trim(strZutaten(intZutatCount)), 2)))
                            itmZT.SubItems.Add("")
                            itmZT.SubItems.Add("")
                            itmZT.SubItems.Add("")
                        Next
                    End If


                    'Beilang
                    If reader("tpBeilage").ToString() <> "" Then
                        'get all BL of this articles
                        strBeilagen = Split(reader("tpBeilage").ToString(), "##")
                        For intZutatCount = 0 To UBound(strBeilagen)

                            Dim itmBL As ListViewItem = lvArtikelListe.Items.Add("")
                            itmBL.SubItems.Add("BL")
                            itmBL.SubItems.Add("BL: " & strBeilagen(intZutatCount))
                            itmBL.SubItems.Add("")
                            itmBL.SubItems.Add("")
                            itmBL.SubItems.Add("")
                        Next
                    End If

                End If
                indx += 1
            Loop

            connection.Close()

        Catch ex As Exception
            MessageBox.Show(Err.Description)
        End Try

        ' With nothing to print, the printer is not opened and the bon number does not advance.
        If lvArtikelListe.Items.Count < 1 Then Return

        ' The value stored under the strPrinter key picks one of five printer profiles (receipt,
        ' kitchen, counter, kitchen 2, kitchen 3), whose keys differ only in prefix or suffix. Any
        ' other value leaves the printer name, control strings and sizes empty or zero.
        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
            Case "1"

                strPrinterName = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                strInitializes = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                strCutter = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                strFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                intPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                intLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                intLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                intLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                intLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")

            Case "2"

                strPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                strInitializes = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                strCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                intPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                intLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                intLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                intLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                intLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")

            Case "3"

                strPrinterName = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                strInitializes = INI_ReadValueFromSettFile("DRUCKER", "TPInitializes", "")
                strCutter = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                strFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                intPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                intLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                intLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                intLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                intLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")

            Case "4"

                strPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter2", "")
                strInitializes = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes2", "")
                strCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter2", "")
                strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw2", "")
                strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont2", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont2", "")
                strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed2", "")
                intPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper2", "")
                intLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne2", "")
                intLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne2", "")
                intLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten2", "")
                intLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten2", "")

            Case "5"

                strPrinterName = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter3", "")
                strInitializes = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes3", "")
                strCutter = INI_ReadValueFromSettFile("DRUCKER", "KPCutter3", "")
                strCashDraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw3", "")
                strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont3", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont3", "")
                strLinefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed3", "")
                intPaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper3", "")
                intLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne3", "")
                intLogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne3", "")
                intLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten3", "")
                intLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten3", "")

        End Select

        ' Characters per line are half the paper width plus four, e.g. width 80 gives 44. The /
        ' yields a Double that is rounded when stored, so width 57 gives 32.5, stored as 32.
        intMaxPrintZeichen = (intPaperWidth / 2) + 4

        ' A dash line of full line width separates each slip's title block from its item, and the
        ' item from the footer.
        Dim grenzeLang As String = New String("-"c, intMaxPrintZeichen)
        Dim grenzeKurz As String = New String("="c, intMaxPrintZeichen)
        Dim grenzeSaldo As String = New String(" "c, 30)

        Dim curCurrency As String = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        Dim curSmCurrency As String = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")
        Dim intBonHeaderFont As Integer = 0
        Dim intBonInhaltFont As Integer = 0
        Dim intBonFooterFont As Integer = 0
        Dim strBonHeader As String = ""
        Dim strBonfooter As String = ""
        Dim intBonWidth As Integer = 0
        Dim intBonHeaderPosition As Integer = 0
        Dim intBonFooterPosition As Integer = 0

        ' The header and footer text files are read with code page 1252.
        Dim bonEncoding As Encoding = Encoding.GetEncoding(1252)

        intBonHeaderFont = INI_ReadValueFromSettFile("BON", "BonHeaderFont", "")
        intBonInhaltFont = INI_ReadValueFromSettFile("BON", "BonInhaltFont", "")
        intBonFooterFont = INI_ReadValueFromSettFile("BON", "BonFooterFont", "")

        ' Both files are read from the application folder under names taken from the BON section.
        ' A missing file throws here, outside any Try.
        strBonHeader = System.IO.File.ReadAllText(System.Windows.Forms.Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), bonEncoding)
        strBonfooter = System.IO.File.ReadAllText(System.Windows.Forms.Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), bonEncoding)

        intBonWidth = INI_ReadValueFromSettFile("BON", "BonWidth", "")
        intBonHeaderPosition = INI_ReadValueFromSettFile("BON", "BonHeaderPosition", "")
        intBonFooterPosition = INI_ReadValueFromSettFile("BON", "BonFooterPosition", "")

        ' BonHeaderPosition and BonFooterPosition overwrite the logo modes from the printer
        ' profile, mapping 0 to 0, 1 to 2 and 2 to 1. Any other value keeps the profile value.
        Select Case intBonHeaderPosition
            Case 0
                intLogoModusVorne = 0
            Case 1
                intLogoModusVorne = 2
            Case 2
                intLogoModusVorne = 1
        End Select

        Select Case intBonFooterPosition
            Case 0
                intLogoModusUnten = 0
            Case 1
                intLogoModusUnten = 2
            Case 2
                intLogoModusUnten = 1
        End Select


        Dim hPrinter As Long
        Dim retValue As Long
        Dim di As DOCINFO
        Dim byteNum As Long
        Dim jobID As Long
        ' OpenPrinter returns 0 on failure. In that case the call ends with nothing printed and
        ' the bon number unchanged.
        retValue = RawPrinterHelper.OpenPrinter(strPrinterName, hPrinter, 0)

        If retValue = 0 Then Exit Sub
        di.pDocName = "AAAAAA"
        di.pOutputFile = Nothing
        di.pDataType = Nothing
        ' Level 1 document info opens one spooler job, and a single page holds every slip of this
        ' call.
        jobID = RawPrinterHelper.StartDocPrinter(hPrinter, 1, di)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        Dim strEndTalon As String = ""
        ' The item-building loops above used the counter as well, so it starts again here.
        intZutatCount = 0

        ' All slips are built into one string. intZutatCount counts every row, including ZT and BL
        ' rows, and gives the slip suffix. E.g. article A with two ingredient rows followed by
        ' article B prints "Bon Nr. 42-1" and then "Bon Nr. 42-4".
        For indx = 0 To lvArtikelListe.Items.Count - 1
            If lvArtikelListe.Items(indx).SubItems(1).Text <> "KRT" Then
                intZutatCount = intZutatCount + 1
                ' Each new article row first closes the previous slip with separator, date, staff,
                ' a line feed and the cut. The first article has no slip to close, which the
                ' empty-string check detects.
                If strEndTalon <> "" Then
                    If lvArtikelListe.Items(indx).SubItems(1).Text <> "ZT" And lvArtikelListe.Items(indx).SubItems(1).Text <> "BL" Then
                        ' ESC ! 0 resets the print mode to normal, so the separator prints in the
                        ' standard font.
                        strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
                        strEndTalon = strEndTalon & grenzeLang & changeChar(strLinefeed)
                        strEndTalon = strEndTalon & Chr(27) & "!" & changeChar(strFont)
                        strEndTalon = strEndTalon & ConvertToZeichen("Datum:") & " " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(strLinefeed)
                        strEndTalon = strEndTalon & ConvertToZeichen("Bediener:") & " " & ConvertToZeichen(personName) & changeChar(strLinefeed)
                        strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
                        ' ESC d 1 prints the buffered text and feeds one line before the
                        ' configured cut sequence.
                        strEndTalon = strEndTalon & Chr(27) & "d" & Chr(1)
                        strEndTalon = strEndTalon & changeChar(strCutter)
                    End If
                End If

                ' Each article row starts a slip: the configured init string, then ESC = 1 to
                ' select the printer and ESC a 0 for left alignment. Next come the bon number in
                ' the title mode, the table title and the separator.
                If lvArtikelListe.Items(indx).SubItems(1).Text <> "ZT" And lvArtikelListe.Items(indx).SubItems(1).Text <> "BL" Then
                    strEndTalon = strEndTalon & changeChar(strInitializes)
                    strEndTalon = strEndTalon & Chr(27) & "=" & Chr(1)
                    strEndTalon = strEndTalon & Chr(27) & "a" & Chr(0)
                    strEndTalon = strEndTalon & Chr(27) & "!" & changeChar(strTitleFont)
                    strEndTalon = strEndTalon & ConvertToZeichen("Bon Nr.") & " " & strBonNr & "-" & intZutatCount & " " & changeChar(strLinefeed)
                    strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
                    strEndTalon = strEndTalon & Chr(27) & "a" & Chr(0)
                    ' The content font from BonInhaltFont is set and then replaced at once, first
                    ' by mode 0 and then by the profile font, so the table title prints in the
                    ' profile font.
                    strEndTalon = strEndTalon & Chr(27) & "!" & (Chr(intBonInhaltFont))
                    strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
                    strEndTalon = strEndTalon & Chr(27) & "!" & changeChar(strFont)
                    strEndTalon = strEndTalon & ConvertToZeichen(strTischTitel) & changeChar(strLinefeed)
                    strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
                    strEndTalon = strEndTalon & Chr(27) & "d" & Chr(1)
                    strEndTalon = strEndTalon & grenzeLang & changeChar(strLinefeed)
                    strEndTalon = strEndTalon & Chr(27) & "!" & changeChar(strFont)
                    ' The article line is the name, four spaces, the price text as stored in
                    ' TBL_TEMP and the small currency unit, with no padding to the line width.
                    strEndTalon = strEndTalon & ConvertToZeichen(lvArtikelListe.Items(indx).SubItems(2).Text) & "    " & lvArtikelListe.Items(indx).SubItems(4).Text & " " & ConvertToZeichen(curSmCurrency) & changeChar(strLinefeed)
                End If

                ' Ingredient and side rows are indented by four spaces and printed only when their
                ' flag is 1. Otherwise they are left out but still counted in intZutatCount.
                If lvArtikelListe.Items(indx).SubItems(1).Text = "ZT" And intZutatenTalonPrint = 1 Then
                    strEndTalon = strEndTalon & "    " & ConvertToZeichen(lvArtikelListe.Items(indx).SubItems(2).Text) & changeChar(strLinefeed)
                End If

                If lvArtikelListe.Items(indx).SubItems(1).Text = "BL" And intBeilagenTalonPrint = 1 Then
                    strEndTalon = strEndTalon & "    " & ConvertToZeichen(lvArtikelListe.Items(indx).SubItems(2).Text) & changeChar(strLinefeed)
                End If

            End If
        Next

        ' Closes the last slip in the same way the loop closes earlier ones. The first row of the
        ' list is always an article, so at least one slip header exists here.
        strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
        strEndTalon = strEndTalon & grenzeLang & changeChar(strLinefeed)
        strEndTalon = strEndTalon & Chr(27) & "!" & changeChar(strFont)
        strEndTalon = strEndTalon & ConvertToZeichen("Datum:") & " " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(strLinefeed)
        strEndTalon = strEndTalon & ConvertToZeichen("Bediener:") & " " & ConvertToZeichen(personName) & changeChar(strLinefeed)
        strEndTalon = strEndTalon & Chr(27) & "!" & Chr(0)
        strEndTalon = strEndTalon & Chr(27) & "d" & Chr(1)
        strEndTalon = strEndTalon & changeChar(strCutter)

        ' The whole command string goes out in one write, with Len of the string as the count.
        ' Then page, document and printer handle are closed in the reverse order of opening.
        retValue = RawPrinterHelper.WritePrinter(hPrinter, strEndTalon, Len(strEndTalon), byteNum)
        retValue = RawPrinterHelper.EndPagePrinter(hPrinter)
        retValue = RawPrinterHelper.EndDocPrinter(hPrinter)
        retValue = RawPrinterHelper.ClosePrinter(hPrinter)
        ' Stores the used number so the next call prints the following one. This line is reached
        ' only after the printer was opened.
        INI_WriteValueToSettFile("GLOBAL", "Bonnummer", strBonNr)

    End Sub


End Module
