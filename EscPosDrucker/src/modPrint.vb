' Builds each receipt as one string of raw printer commands and text, then sends it to a Windows
' printer queue in a single write. PrintFromBonNr prints a settled bill. It reads the order row,
' the tax rates and the booked item rows from the database and copies the items into a ListView
' that is never placed on a form, where it serves as an ordered item table. It then lays out
' header, items, total, a per-rate tax table, customer text, footer and TSE data. PrintZR follows
' the same layout for the open items of a table, without TSE data or cash drawer. Both take
' printer profile, fonts, line width and header/footer files from the settings file, and both open
' the printer, start document and page, write, and then end page and document and close the
' printer, in that order.
Partial Public Module modPrint

    ''' <summary>
    ''' strBonNr selects the order in TBL_BESTELLUNGEN. intPrintMode 1 uses the Bon* settings of
    ''' section BON and 2 uses the BBeleg* settings. strPrinter is the DRUCKER key whose value "1",
    ''' "2" or "3" picks the BonPrinter, KuechenPrinter or ThekePrinter profile. iDrawer must be 1
    ''' for the cash drawer to open. A missing order or an unreadable item list ends the method with
    ''' a message box and no output.
    ''' </summary>
    Public Sub PrintFromBonNr(strBonNr As String, intPrintMode As Int32, strPrinter As String, iDrawer As Integer)

        Dim strDrucker As String = ""
        Dim strInitialize As String = ""
        Dim strCutPaper As String = ""
        Dim strCashdraw As String = ""
        Dim strCashDrawerPort As String = ""

        Dim strFont As String = ""
        Dim strTitleFont As String = ""
        Dim strLineFeed As String = ""

        ' A value of 1 prints the extra (ZT) and side (BL) lines under their item; any other value
        ' leaves them off the paper.
        Dim iZuatenPrint As Int32 = 0
        Dim iBeilagenPrint As Int32 = 0

        ' Despite the prefix, these hold numbers: the alignment argument sent with ESC a for the
        ' header and footer text.
        Dim strFooterNachher As Int32
        Dim strHeaderNachher As Int32

        ' Slot number and mode of a logo stored in the printer; a slot of 0 or less prints no logo
        ' at that position.
        Dim strLogoVorne As Int32
        Dim strLogoModus As Int32

        Dim strLogoUnten As Int32
        Dim strLogoModusUnten As Int32

        ' Paper setting of the chosen profile; it only sets the width of the separator lines.
        Dim strPapierText As Int32

        ' Rate table with 12 rows: column 0 the TBL_TAX ID, 1 the rate as text, 2 its description,
        ' 3 the gross turnover booked at that rate, kept as text and converted with CDbl when
        ' added to.
        Dim vWaren(11, 3) As String

        Dim vMwSt(0, 5) As String

        ' Sum of price times quantity over all main items; printed as Gesamt and on the payment
        ' line.
        Dim dGesamtSumme As Double = 0
        Dim strGesamtSumme As String = ""

        Dim dRabattP As Double = 0
        Dim strZahlungsart As String = ""
        Dim strCashmode As String = ""
        Dim strTische As String = ""
        Dim strKunden As String = ""
        Dim dKundenRabatt As Double
        Dim dMitarbeiter As Int32
        Dim strBediener As String = ""
        Dim strDatum As String = ""

        Dim strKasse As String

        ' 1 merges equal consecutive items into one line with summed quantity; read from
        ' CombineRechnung.
        Dim iCombine As Int32 = 0

        Dim strArtikelID As String = ""
        Dim strArtikelPLU As String = ""
        Dim strArtikelName As String = ""
        Dim dArtikelMenge As Double = 0
        Dim strArtikelPreis As String = ""
        Dim strZutatenID As String = ""
        Dim strBeilagenID As String = ""
        Dim strArtikelText As String = ""

        Dim vText() As String
        Dim vText2() As String

        Dim strMwSt As String = ""
        Dim strMwStOld As String = ""
        Dim dMwStMenge As Double = 0
        Dim strArtikelTax As String = ""

        ' The settings come back as text and are converted to Int32 on assignment, so these keys
        ' must hold numbers.
        iZuatenPrint = INI_ReadValueFromSettFile("GLOBAL", "ZutatenPrint", "")
        iBeilagenPrint = INI_ReadValueFromSettFile("GLOBAL", "BeilagenPrint", "")
        iCombine = INI_ReadValueFromSettFile("GLOBAL", "CombineRechnung", "")

        Dim conny As OleDb.OleDbConnection = DBHelper.GetConnection()

        ' The check runs before any database access, so an empty number opens no connection.
        If strBonNr = "" Then
            MessageBox.Show("keine Bonnummer!")
            Exit Sub
        End If

        Dim Rec As OleDb.OleDbDataReader
        Dim Cmd As OleDb.OleDbCommand
        Dim iDS As Int32 = 0

        Try
            ' OleDb binds ? placeholders by position; the parameter name only labels it.
            Cmd = New OleDb.OleDbCommand("Select * FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?", conny)
            Cmd.Parameters.AddWithValue("@Rechnungsnr", strBonNr)
            conny.Open()
            Rec = Cmd.ExecuteReader()
            ' Each matching row overwrites the fields read so far, so with several rows the values
            ' of the last one are used; iDS counts the rows for the check below.
            While Rec.Read
                strDatum = IIf(IsDBNull(Rec("Datum")), "", Rec("Datum"))
                strCashmode = IIf(IsDBNull(Rec("Cashmode")), "", Rec("Cashmode"))
                ' From here strBonNr holds the database value, which the title line and the TSE
                ' lookups use.
                strBonNr = IIf(IsDBNull(Rec("Rechnungsnr")), "", Rec("Rechnungsnr"))
                strKunden = IIf(IsDBNull(Rec("KundenText")), "", Rec("KundenText"))
                strTische = IIf(IsDBNull(Rec("TischText")), "", Rec("TischText"))
                dKundenRabatt = IIf(IsDBNull(Rec("KundenRabatt")), 0, Rec("KundenRabatt"))
                dMitarbeiter = IIf(IsDBNull(Rec("PersonalID")), 0, Rec("PersonalID"))

                strArtikelText = IIf(IsDBNull(Rec("Artikel")), "", Rec("Artikel"))
                ' Without a till ID the receipt prints "0" as Kasse.
                strKasse = IIf(IsDBNull(Rec("KassenID")), "0", Rec("KassenID"))

                iDS += 1
            End While
            conny.Close()
        Catch ex As Exception
            ' An error here leaves iDS at the rows read so far; with none the method ends below
            ' with "nicht gefunden".
            MessageBox.Show(Err.Description)
        End Try
        Cmd = Nothing
        Rec = Nothing

        If iDS = 0 Then
            MessageBox.Show("Bonnummer nicht gefunden!")
            Exit Sub
        End If

        ' With BedienerName 1 the staff ID is turned into a name; otherwise the bare number is
        ' printed.
        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            strBediener = setPersonalName(dMitarbeiter, 1, 0, strKasse)
        Else
            ' Implicit conversion of the number to text, e.g. PersonalID 7 becomes "7".
            strBediener = dMitarbeiter
        End If


        ' Column 1 of each row marks its kind: a PLU for a main item, or "ZT", "BL", "DL" or
        ' "FRTEXT". The print loop below branches on it.
        Dim lvReceiptList As New ListView

        iDS = 0

        Try
            ' Sorting by tax puts equal rates next to each other, which the duplicate check inside
            ' the loop relies on.
            Cmd = New OleDb.OleDbCommand("SELECT ID, tax, bez From TBL_TAX ORDER BY tax", conny)
            conny.Open()
            Rec = Cmd.ExecuteReader()
            While Rec.Read
                ' Only the first row of a run of equal rate texts is stored; for 7, 7, 19 the rows
                ' at index 0 and 2 are filled.
                If strMwStOld <> IIf(IsDBNull(Rec("tax")), "0", Rec("tax")).ToString Then
                    strMwStOld = IIf(IsDBNull(Rec("tax")), "0", Rec("tax")).ToString

                    vWaren(iDS, 0) = IIf(IsDBNull(Rec("ID")), "0", Rec("ID"))
                    vWaren(iDS, 1) = IIf(IsDBNull(Rec("tax")), "0", Rec("tax"))
                    vWaren(iDS, 2) = IIf(IsDBNull(Rec("bez")), "", Rec("bez"))
                    ' Turnover starts at "0" so that CDbl in the print loop can add to it.
                    vWaren(iDS, 3) = "0"

                End If
                ' The row index also advances for skipped duplicates, so their rows stay unset.
                ' More than 12 rows in TBL_TAX run past the array bounds. The exception then ends
                ' the read in the Catch, which closes the connection, and the rates read so far
                ' remain.
                iDS += 1
            End While
            conny.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
            conny.Close()
        End Try
        Cmd = Nothing
        ' The reader is closed here even when the loop ended in the Catch.
        If Rec IsNot Nothing Then Rec.Close()
        Rec = Nothing

        Dim strBonNr2 As String = ""

        ' setBonNrFromOrder is called again inside both queries below and its result is inserted
        ' there without quotes, so it must be a value the BonNr column can compare with directly.
        strBonNr2 = setBonNrFromOrder(strBonNr)

        If strBonNr2 = "" Then
            MessageBox.Show("Bonnummer nicht gefunden!")
            Exit Sub
        End If

        Dim strSQL As String = ""

        ' With merging on, sorting by PLU, name and price brings equal items together; merging
        ' only joins rows that follow each other.
        If iCombine = 1 Then
            strSQL = "SELECT [ID], PLU, ProdName, ProdVol, ProdPrice, ProdTax, vZutaten, vBeilage, vZutatenText FROM tbl_vwaren " &
                    "WHERE CBool(Storno) = false AND BonNr = " & setBonNrFromOrder(strBonNr) & " " &
                    "ORDER BY PLU ASC, ProdName ASC, ProdPrice ASC"
        Else
            strSQL = "SELECT [ID], PLU, ProdName, ProdVol, ProdPrice, ProdTax, vZutaten, vBeilage, vZutatenText FROM tbl_vwaren " &
                    "WHERE CBool(Storno) = false AND BonNr = " & setBonNrFromOrder(strBonNr) & " " &
                    "ORDER BY ID ASC"
        End If

        Try
            With lvReceiptList
                ' Column order sets the SubItems indices used later: 1 PLU or marker, 2 name, 3
                ' quantity, 4 price, 5 tax rate.
                .Clear()
                .View = View.Details
                .Columns.Add("ID", 50, HorizontalAlignment.Left)
                .Columns.Add("PLU", 50, HorizontalAlignment.Left)
                .Columns.Add("Name", 100, HorizontalAlignment.Left)
                .Columns.Add("Menge", 50, HorizontalAlignment.Left)
                .Columns.Add("Preis", 100, HorizontalAlignment.Left)
                .Columns.Add("MwSt.", 50, HorizontalAlignment.Left)
            End With

            Cmd = New OleDb.OleDbCommand(strSQL, conny)

            conny.Open()
            Rec = Cmd.ExecuteReader()

            iDS = 0
            While Rec.Read
                If iCombine = 1 Then
                    ' The first row only opens the pending group; nothing is added to the list
                    ' until a different row arrives.
                    If iDS = 0 Then
                        strArtikelID = Rec("ID").ToString
                        strArtikelPLU = Rec("PLU").ToString
                        strArtikelName = Rec("ProdName").ToString
                        dArtikelMenge = Rec("ProdVol").ToString
                        strArtikelPreis = Rec("ProdPrice").ToString
                        strZutatenID = Rec("vZutaten").ToString
                        strBeilagenID = Rec("vBeilage").ToString
                        strMwSt = Rec("ProdTax").ToString
                    Else
                        ' PLU and tax rate are not compared, so a merged line keeps ID, PLU and
                        ' rate of the first row of its run.
                        If strArtikelName = Rec("ProdName").ToString And
                                strArtikelPreis = Rec("ProdPrice").ToString And
                                strZutatenID = Rec("vZutaten").ToString And
                                strBeilagenID = Rec("vBeilage").ToString Then
                            ' Adding the quantity text to the Double converts it to a number; two
                            ' rows with quantity 1 give 2.
                            dArtikelMenge += Rec("ProdVol").ToString
                        Else
                            ' A different row closes the pending group: its main line goes in
                            ' first, then one line per extra and per side.
                            With lvReceiptList
                                Dim lvitm As ListViewItem = .Items.Add(strArtikelID)
                                lvitm.SubItems.Add(strArtikelPLU)
                                lvitm.SubItems.Add(strArtikelName)
                                lvitm.SubItems.Add(dArtikelMenge)
                                lvitm.SubItems.Add(strArtikelPreis)
                                lvitm.SubItems.Add(strMwSt)

                                If strZutatenID <> "" Then
                                    ' Extras are a comma list; each entry is trimmed and split
                                    ' after its first character, so "A12" calls ZutatenFromID("A",
                                    ' "12").
                                    vText = Split(strZutatenID, ",")
                                    For iDS = 0 To UBound(vText)
                                        lvitm = .Items.Add("")
                                        lvitm.SubItems.Add("ZT")
                                        lvitm.SubItems.Add(ZutatenFromID(Left(Trim(vText(iDS)), 1), Mid(Trim(vText(iDS)), 2)))
                                        lvitm.SubItems.Add("")
                                        lvitm.SubItems.Add("")
                                        lvitm.SubItems.Add("")
                                    Next
                                End If

                                If strBeilagenID <> "" Then
                                    ' Sides are separated by "##"; "Reis##Salat" yields the lines
                                    ' "BL: Reis" and "BL: Salat".
                                    vText2 = Split(strBeilagenID, "##")
                                    For iDS = 0 To UBound(vText2)
                                        lvitm = .Items.Add("")
                                        lvitm.SubItems.Add("BL")
                                        lvitm.SubItems.Add("BL: " & vText2(iDS))
                                        lvitm.SubItems.Add("")
                                        lvitm.SubItems.Add("")
                                        lvitm.SubItems.Add("")
                                    Next
                                End If

                            End With
                            ' The current row becomes the new pending group.
                            strArtikelID = Rec("ID").ToString
                            strArtikelPLU = Rec("PLU").ToString
                            strArtikelName = Rec("ProdName").ToString
                            dArtikelMenge = Rec("ProdVol").ToString
                            strArtikelPreis = Rec("ProdPrice").ToString
                            strZutatenID = Rec("vZutaten").ToString
                            strBeilagenID = Rec("vBeilage").ToString
                            strMwSt = Rec("ProdTax").ToString
                        End If
                    End If

                Else
                    ' Without merging, each row goes in as its own main line in ID order, directly
                    ' followed by its extras and sides.
                    With lvReceiptList
                        Dim lvitm As ListViewItem = .Items.Add(Rec("ID").ToString)
                        lvitm.SubItems.Add(Rec("PLU").ToString)
                        lvitm.SubItems.Add(Rec("ProdName").ToString)
                        lvitm.SubItems.Add(Rec("ProdVol").ToString)
                        lvitm.SubItems.Add(Rec("ProdPrice").ToString)
                        lvitm.SubItems.Add(Rec("ProdTax").ToString)

                        strZutatenID = Rec("vZutaten").ToString
                        strBeilagenID = Rec("vBeilage").ToString

                        If strZutatenID <> "" Then
                            vText = Split(strZutatenID, ",")
                            For iDS = 0 To UBound(vText)
                                lvitm = .Items.Add("")
                                lvitm.SubItems.Add("ZT")
                                lvitm.SubItems.Add(ZutatenFromID(Left(Trim(vText(iDS)), 1), Mid(Trim(vText(iDS)), 2)))
                                lvitm.SubItems.Add("")
                                lvitm.SubItems.Add("")
                                lvitm.SubItems.Add("")
                            Next
                        End If

                        If strBeilagenID <> "" Then
                            vText2 = Split(strBeilagenID, "##")
                            For iDS = 0 To UBound(vText2)
                                lvitm = .Items.Add("")
                                lvitm.SubItems.Add("BL")
                                lvitm.SubItems.Add("BL: " & vText2(iDS))
                                lvitm.SubItems.Add("")
                                lvitm.SubItems.Add("")
                                lvitm.SubItems.Add("")
                            Next
                        End If

                    End With

                End If
                iDS += 1
            End While

            ' The last pending group of the merged case is still to be added after the reader is
            ' done.
            conny.Close()


            ' iDS is 0 only when no row was read; then there is no pending item.
            If iCombine = 1 And iDS > 0 Then
                With lvReceiptList
                    Dim lvitm As ListViewItem = .Items.Add(strArtikelID)
                    lvitm.SubItems.Add(strArtikelPLU)
                    lvitm.SubItems.Add(strArtikelName)
                    lvitm.SubItems.Add(dArtikelMenge)
                    lvitm.SubItems.Add(strArtikelPreis)
                    lvitm.SubItems.Add(strMwSt)

                    If strZutatenID <> "" Then
                        vText = Split(strZutatenID, ",")
                        For iDS = 0 To UBound(vText)
                            lvitm = .Items.Add("")
                            lvitm.SubItems.Add("ZT")
                            lvitm.SubItems.Add(ZutatenFromID(Left(Trim(vText(iDS)), 1), Mid(Trim(vText(iDS)), 2)))
                            lvitm.SubItems.Add("")
                            lvitm.SubItems.Add("")
                            lvitm.SubItems.Add("")
                        Next
                    End If

                    If strBeilagenID <> "" Then
                        vText2 = Split(strBeilagenID, "##")
                        For iDS = 0 To UBound(vText2)
                            lvitm = .Items.Add("")
                            lvitm.SubItems.Add("BL")
                            lvitm.SubItems.Add("BL: " & vText2(iDS))
                            lvitm.SubItems.Add("")
                            lvitm.SubItems.Add("")
                            lvitm.SubItems.Add("")
                        Next
                    End If

                End With

            End If

        Catch ex As Exception
            ' Without its items the receipt is not printed.
            MessageBox.Show(Err.Description)
            conny.Close()
            Exit Sub
        End Try

        ' --------------------------
        ' Init RawPrinterHelper
        ' --------------------------


        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")

            Case "1"
                strDrucker = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                strInitialize = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                strCutPaper = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                strCashDrawerPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort", "")
                strCashdraw = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")

                strFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                strLineFeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")

                strPapierText = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")


                strLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                strLogoModus = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")

                strLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                strLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")


            Case "2"
                strDrucker = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                strInitialize = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                strCutPaper = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                strCashDrawerPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort2", "")
                strCashdraw = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")

                strFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                strLineFeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")

                strPapierText = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")

                strLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                strLogoModus = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")

                strLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                strLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")


            Case "3"
                strDrucker = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                strInitialize = INI_ReadValueFromSettFile("DRUCKER", "TPInitializes", "")
                strCutPaper = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                strCashDrawerPort = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort3", "")
                strCashdraw = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")

                strFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                strTitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                strLineFeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")

                strPapierText = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")

                strLogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                strLogoModus = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")

                strLogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                strLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")


        End Select

        ' Linie erzeugen
        Dim iLine As Int32 = (strPapierText / 2) + 4
        ' The / operator yields a Double, which is rounded to even on assignment: a paper setting
        ' of 47 gives 23.5 + 4 = 27.5, stored as 28 characters.
        Dim strLine As String = New String("-", iLine)
        Dim strLine2 As String = New String("=", iLine)

        ' Thirty spaces put in front of each tax table value so that Right() can cut a fixed-width
        ' field from it.
        Dim strDSpace As String = New String(" ", 30)

        Dim strBonWaehrung As String = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        ' Currency text printed on the total and payment lines.
        Dim strBonWaehrungSm As String = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")


        Dim strHeaderFont As Int32 = 0
        Dim strInhaltFont As Int32 = 0
        Dim strFooterFont As Int32 = 0

        Dim strBonHeaderFile As String = ""
        Dim strBonFooterFile As String = ""

        Dim iBonWidth As Int32 = 0
        Dim iBonHeader As Int32 = 0
        Dim iBonFooter As Int32 = 0

        ' Code page 1252 is used to read the header and footer text files.
        Dim myEncoder As Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        ' Any mode other than 1 or 2 leaves fonts and positions at 0 and header and footer empty.
        If intPrintMode = 1 Then

            strHeaderFont = INI_ReadValueFromSettFile("BON", "BonHeaderFont", "")
            strInhaltFont = INI_ReadValueFromSettFile("BON", "BonInhaltFont", "")
            strFooterFont = INI_ReadValueFromSettFile("BON", "BonFooterFont", "")

            ' The file names from the settings are taken relative to the application folder; a
            ' missing file throws here, before the printer is opened.
            strBonHeaderFile = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), myEncoder)
            strBonFooterFile = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), myEncoder)

            iBonWidth = INI_ReadValueFromSettFile("BON", "BonWidth", "")

            iBonHeader = INI_ReadValueFromSettFile("BON", "BonHeaderPosition", "")
            iBonFooter = INI_ReadValueFromSettFile("BON", "BonFooterPosition", "")

        ElseIf intPrintMode = 2 Then

            strHeaderFont = INI_ReadValueFromSettFile("BON", "BBelegHeaderFont", "")
            strInhaltFont = INI_ReadValueFromSettFile("BON", "BBelegInhaltFont", "")
            strFooterFont = INI_ReadValueFromSettFile("BON", "BBelegFooterFont", "")

            strBonHeaderFile = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BBelegHeaderFile", ""), myEncoder)
            strBonFooterFile = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BBelegFooterFile", ""), myEncoder)

            iBonWidth = INI_ReadValueFromSettFile("BON", "BBelegWidth", "")

            iBonHeader = INI_ReadValueFromSettFile("BON", "BBelegHeaderPosition", "")
            iBonFooter = INI_ReadValueFromSettFile("BON", "BBelegFooterPosition", "")

        End If

        ' ESC a takes 0 left, 1 centred, 2 right, while setting 1 means right and 2 centred:
        ' BonHeaderPosition 1 sends 2. Values outside 0 to 2 keep the initial 0, left.
        Select Case iBonHeader
            Case 0
                strHeaderNachher = 0
            Case 1
                strHeaderNachher = 2
            Case 2
                strHeaderNachher = 1
        End Select

        Select Case iBonFooter
            Case 0
                strFooterNachher = 0
            Case 1
                strFooterNachher = 2
            Case 2
                strFooterNachher = 1
        End Select


        ' Open Printer
        Dim hPrinter As Long
        ' The handle comes back through hPrinter; a result of 0 means the printer could not be
        ' opened.
        Dim lResult As Long = RawPrinterHelper.OpenPrinter(strDrucker, hPrinter, 0)

        ' Nothing is sent then, and no message is shown.
        If lResult = 0 Then Exit Sub
        ' The printer is ended and closed again also when building the receipt fails.
        Try

            ' pDocName is the job name the spooler lists; with no data type the driver's default
            ' is used.
            Dim di As New DOCINFO
            di.pDocName = "AAAAAA"
            di.pOutputFile = Nothing
            di.pDataType = Nothing

            RawPrinterHelper.StartDocPrinter(hPrinter, 1, di)
            Call RawPrinterHelper.StartPagePrinter(hPrinter)

            Dim sBuffer As String = ""

            ' The configured initialise sequence goes through changeChar before it is appended, as
            ' do the line feed, cutter, drawer and title font settings.
            sBuffer = sBuffer & changeChar(strInitialize)
            ' ESC = 1 selects the printer as the device that takes the following data.
            sBuffer = sBuffer & Chr(27) & "=" & Chr(1)

            ' FS p prints the logo stored in the printer under that slot number, with the
            ' configured mode.
            If strLogoVorne > 0 Then
                sBuffer = sBuffer & Chr(28) & "p" & Chr(strLogoVorne) & Chr(strLogoModus)

            End If

            ' ESC a sets the alignment and ESC ! the print mode for the header text; both are
            ' reset to 0 after it.
            sBuffer = sBuffer & Chr(27) & "a" & Chr(strHeaderNachher)
            ' ESC ! sets the print mode from the numeric font setting. The title and body fonts go
            ' through changeChar instead, so those settings are stored in a different form.
            sBuffer = sBuffer & Chr(27) & "!" & Chr(strHeaderFont)

            ' The header file is trimmed only on the left, so its trailing line breaks stay; the
            ' footer is trimmed on both sides.
            sBuffer = sBuffer & ConvertToZeichen(LTrim(strBonHeaderFile)) & changeChar(strLineFeed)

            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
            sBuffer = sBuffer & Chr(27) & "a" & Chr(0)

            ' The title font setting goes through changeChar, while the header, body and footer
            ' fonts are sent as Chr of a number.
            sBuffer = sBuffer & Chr(27) & "!" & changeChar(strTitleFont)

            ' The title shows the number as read from TBL_BESTELLUNGEN.
            sBuffer = sBuffer & ConvertToZeichen("Rechnung: " & strBonNr) & changeChar(strLineFeed)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)

            ' The table text gets one extra line fed above it and is left out when blank.
            If Trim(strTische) <> "" Then
                sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
                sBuffer = sBuffer & ConvertToZeichen(strTische) & changeChar(strLineFeed)
            End If

            sBuffer = sBuffer & strLine & changeChar(strLineFeed)


            sBuffer = sBuffer & Chr(27) & "a" & Chr(0)
            ' Item lines use the body font from section BON.
            sBuffer = sBuffer & Chr(27) & "!" & Chr(strInhaltFont)


            ' Rows are printed in list order, so extras and sides appear right after their main
            ' item.
            For iDS = 0 To lvReceiptList.Items.Count - 1
                ' DL rows produce no output and add nothing to the totals.
                If lvReceiptList.Items(iDS).SubItems(1).Text = "DL" Then


                Else
                    ' Every row not marked ZT, BL, FRTEXT or DL is a main item: it prints a
                    ' formatted line and counts toward the totals.
                    If lvReceiptList.Items(iDS).SubItems(1).Text <> "ZT" And
                        lvReceiptList.Items(iDS).SubItems(1).Text <> "BL" And
                        lvReceiptList.Items(iDS).SubItems(1).Text <> "FRTEXT" Then

                        sBuffer = sBuffer & ConvertToZeichen(GetBonFormule(lvReceiptList.Items(iDS))) & changeChar(strLineFeed)

                        ' Price times quantity from the text columns, e.g. price 2.50 and quantity
                        ' 3 give 7.50 gross for this line.
                        dMwStMenge = lvReceiptList.Items(iDS).SubItems(4).Text * lvReceiptList.Items(iDS).SubItems(3).Text
                        strArtikelTax = lvReceiptList.Items(iDS).SubItems(5).Text


                        ' The amount goes to each rate row whose text equals the item's rate
                        ' exactly; an item whose rate text matches no row still counts in the
                        ' total but in no rate line.
                        For j = 0 To UBound(vWaren)
                            If vWaren(j, 1) = strArtikelTax Then
                                vWaren(j, 3) = CDbl(vWaren(j, 3)) + dMwStMenge
                            End If
                        Next

                        dGesamtSumme = dGesamtSumme + dMwStMenge


                    Else
                        ' Extras and sides print indented by four spaces and only when enabled;
                        ' free text rows always print.
                        If lvReceiptList.Items(iDS).SubItems(1).Text = "ZT" And iZuatenPrint = 1 Then

                            sBuffer = sBuffer & "    " & ConvertToZeichen(lvReceiptList.Items(iDS).SubItems(2).Text) & changeChar(strLineFeed)
                        End If

                        If lvReceiptList.Items(iDS).SubItems(1).Text = "BL" And iBeilagenPrint = 1 Then
                            sBuffer = sBuffer & "    " & ConvertToZeichen(lvReceiptList.Items(iDS).SubItems(2).Text) & changeChar(strLineFeed)
                        End If

                        If lvReceiptList.Items(iDS).SubItems(1).Text = "FRTEXT" Then
                            sBuffer = sBuffer & "    " & ConvertToZeichen(lvReceiptList.Items(iDS).SubItems(2).Text) & changeChar(strLineFeed)
                        End If

                    End If
                End If
            Next

            ' The body font is reset before the separator so the line keeps its normal width.
            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
            sBuffer = sBuffer & strLine & changeChar(strLineFeed)

            sBuffer = sBuffer & Chr(27) & "!" & changeChar(strTitleFont)
            ' Format "#,##0.00;" gives two decimals with group separators of the current culture,
            ' e.g. 1234.5 as 1,234.50 under English settings.
            sBuffer = sBuffer & ConvertToZeichen("Gesamt") & " " & ConvertToZeichen(strBonWaehrungSm) & ": " & Format(dGesamtSumme, "#,##0.00;") & changeChar(strLineFeed)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)


            sBuffer = sBuffer & strLine2 & changeChar(strLineFeed)


            sBuffer = sBuffer & Chr(27) & "!" & changeChar(strFont)

            sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
            ' The tax table uses the profile font, one line lower.
            sBuffer = sBuffer & ConvertToZeichen("MwSt.% |  Brutto  |  Netto  |   Steuer") & changeChar(strLineFeed)

            ' Rows with no turnover are skipped, and so are rows whose rate is 0.
            For i = 0 To UBound(vWaren)
                If vWaren(i, 3) <> 0 Then
                    If vWaren(i, 1) <> 0 Then
                        ' Right() keeps the last 5 characters, so rate "19" becomes "   19% |".
                        sBuffer = sBuffer & Microsoft.VisualBasic.Right("    " & strDSpace & vWaren(i, 1), 5) & "% |"
                        sBuffer = sBuffer & Microsoft.VisualBasic.Right("        " & strDSpace & Format(CDbl(vWaren(i, 3)), "#,##0.00;"), 9) & " |"
                        ' Net is gross times 100 over 100 plus rate: 11.90 at 19 % gives 10.00.
                        sBuffer = sBuffer & Microsoft.VisualBasic.Right("        " & strDSpace & Format(CDbl(vWaren(i, 3)) * 100 / (100 + CDbl(vWaren(i, 1))), "#,##0.00;"), 8) & " |"
                        ' Tax is gross minus net rounded to cents, so the printed net and tax add
                        ' up to the gross: 10.00 at 7 % gives net 9.35 and tax 0.65.
                        sBuffer = sBuffer & Microsoft.VisualBasic.Right("     " & strDSpace & Format(CDbl(vWaren(i, 3)) - Math.Round(CDbl(vWaren(i, 3)) * 100 / (100 + CDbl(vWaren(i, 1))), 2), "#,##0.00;"), 8) & changeChar(strLineFeed)
                    End If
                End If
            Next

            sBuffer = sBuffer & Chr(27) & "d" & Chr(1)

            sBuffer = sBuffer & Chr(27) & "!" & changeChar(strFont)

            ' The payment line repeats the total with the payment mode read from the order.
            sBuffer = sBuffer & ConvertToZeichen("Zahlart:") & " " & ConvertToZeichen(strCashmode) & "  " & Format(dGesamtSumme, "#,##0.00;") & " " & ConvertToZeichen(strBonWaehrungSm) & changeChar(strLineFeed)

            ' The date is printed as the text stored with the order, not the current time.
            sBuffer = sBuffer & ConvertToZeichen("Datum") & " " & strDatum & changeChar(strLineFeed)
            sBuffer = sBuffer & ConvertToZeichen("Bediener:") & " " & ConvertToZeichen(strBediener) & changeChar(strLineFeed)
            sBuffer = sBuffer & "Kasse: " & ConvertToZeichen(strKasse) & changeChar(strLineFeed)

            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)

            ' A customer text gets its own block between separators. When the order also has an
            ' article text, this block closes with a separator and the article text block below
            ' does not open with another one.
            If Trim(strKunden) <> "" Then
                sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
                sBuffer = sBuffer & strLine & changeChar(strLineFeed)
                sBuffer = sBuffer & Chr(27) & "a" & Chr(0)

                sBuffer = sBuffer & Chr(27) & "!" & changeChar(strFont)
                sBuffer = sBuffer & ConvertToZeichen(strKunden) & changeChar(strLineFeed)

                If Trim(strArtikelText) <> "" Then
                    sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
                    sBuffer = sBuffer & strLine & changeChar(strLineFeed)
                    sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
                End If

            End If

            ' The separator above the article text is only added when no customer block has
            ' already drawn one.
            If Trim(strArtikelText) <> "" Then
                If Trim(strKunden) = "" Then
                    sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
                    sBuffer = sBuffer & strLine & changeChar(strLineFeed)
                End If
                sBuffer = sBuffer & Chr(27) & "a" & Chr(0)
                sBuffer = sBuffer & Chr(27) & "!" & changeChar(strFont)
                sBuffer = sBuffer & ConvertToZeichen(strArtikelText) & changeChar(strLineFeed)
                sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
                sBuffer = sBuffer & strLine & changeChar(strLineFeed)

            End If

            ' Footer

            sBuffer = sBuffer & Chr(27) & "d" & Chr(1)


            ' Footer alignment and font come from the BON settings, with the same position swap as
            ' the header.
            sBuffer = sBuffer & Chr(27) & "a" & Chr(strFooterNachher)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(strFooterFont)

            sBuffer = sBuffer & ConvertToZeichen(Trim(strBonFooterFile)) & changeChar(strLineFeed)

            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
            sBuffer = sBuffer & Chr(27) & "d" & Chr(1)


            ' Transaktionsnummer drucken
            sBuffer = sBuffer & strLine & changeChar(strLineFeed)


            ' The TSE block is left-aligned. Each label is sent in one print mode and its value in
            ' another, after which the mode is reset for the next label.
            sBuffer = sBuffer & Chr(27) & "a" & Chr(0)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)

            ' TANR drucken:
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-Transaktion    : ")
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            ' Transaction number, start, end and signature counter are looked up by the bon number
            ' read from the order.
            sBuffer = sBuffer & getBON_TANR(strBonNr) & changeChar(strLineFeed)

            ' TANR START_TIME
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-Start          : ")
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & getBON_START(strBonNr) & changeChar(strLineFeed)

            ' TANR END_TIME
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-Ende           : ")
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & getBON_ENDE(strBonNr) & changeChar(strLineFeed)

            ' TANR SICHERUNGSID
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-Signaturnr.    : ")
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & getBON_SIGZ(strBonNr) & changeChar(strLineFeed)

            ' TIMEFORMAT:
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-Zeitformat     : ")
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            ' Time format, hash algorithm, serial and public key come from section TSE of the
            ' settings file, not from the order.
            sBuffer = sBuffer & ConvertToZeichen(INI_ReadValueFromSettFile("TSE", "TSE_ZEITFORMAT", "")) & changeChar(strLineFeed)

            ' CRYPTALGORYTHMN
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-HashAlgorithmus: ")
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & ConvertToZeichen(INI_ReadValueFromSettFile("TSE", "TSE_SIG_ALGO", "")) & changeChar(strLineFeed)

            ' TSE SERIAL
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            ' Serial, signature and public key each get a line feed after the label, so the long
            ' value starts on a line of its own.
            sBuffer = sBuffer & ConvertToZeichen("TSE-Seriennummer   : ") & changeChar(strLineFeed)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & ConvertToZeichen(INI_ReadValueFromSettFile("TSE", "TSE_SERIAL", "")) & changeChar(strLineFeed)

            ' TANR SIGNATURE
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-Signatur       : ") & changeChar(strLineFeed)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & ConvertToZeichen(getBON_SIG(strBonNr)) & changeChar(strLineFeed)

            ' PUBLIC KEY
            sBuffer = sBuffer & Chr(27) & "!" & Chr(9)
            sBuffer = sBuffer & ConvertToZeichen("TSE-PublicKey      : ") & changeChar(strLineFeed)
            sBuffer = sBuffer & Chr(27) & "!" & Chr(1)
            sBuffer = sBuffer & ConvertToZeichen(INI_ReadValueFromSettFile("TSE", "TSE_PUBLIC_KEY", "")) & changeChar(strLineFeed)

            sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
            sBuffer = sBuffer & strLine & changeChar(strLineFeed)

            ' Footer endet

            If strLogoUnten > 0 Then
                sBuffer = sBuffer & Chr(28) & "p" & Chr(strLogoUnten) & Chr(strLogoModusUnten)
            End If

            sBuffer = sBuffer & Chr(27) & "d" & Chr(1)

            ' The cutter sequence follows one fed line so the last text is clear of the blade.
            sBuffer = sBuffer & changeChar(strCutPaper)

            ' With OrderCashDraw 0 the drawer is handled here and only when iDrawer is 1. Port "1"
            ' appends the drawer sequence to the print data, so it reaches the printer after the
            ' cut. Port "2" calls openDraw directly.
            If CInt(INI_ReadValueFromSettFile("DRUCKER", "OrderCashDraw", "")) = 0 Then
                If strCashDrawerPort = "1" And iDrawer = 1 Then
                    sBuffer = sBuffer & changeChar(strCashdraw)
                End If
                If strCashDrawerPort = "2" And iDrawer = 1 Then
                    ' openDraw runs before WritePrinter, so on this port the drawer opens before
                    ' the receipt data is sent.
                    openDraw()
                End If
            End If

            Dim Bytes As Long

            ' The whole receipt goes out in one call; Len counts characters, and Bytes receives
            ' how many were written.
            lResult = RawPrinterHelper.WritePrinter(hPrinter, sBuffer, Len(sBuffer), Bytes)
        Finally
            ' These calls also run when building the buffer threw, so the page and job are ended
            ' and the handle released.
            lResult = RawPrinterHelper.EndPagePrinter(hPrinter)
            lResult = RawPrinterHelper.EndDocPrinter(hPrinter)
            lResult = RawPrinterHelper.ClosePrinter(hPrinter)
        End Try

    End Sub

    ''' <summary>
    ''' Prints the interim bill of table strTischNr: its open TBL_TEMP items, laid out as PrintFromBonNr
    ''' lays out a receipt, with the in-house rate tpProdTax2. Nothing is paid yet, so there is no TSE
    ''' block and no cash drawer. strPrinter names the DRUCKER key whose value "1", "2" or "3" picks the
    ''' BonPrinter, KuechenPrinter or ThekePrinter settings.
    ''' </summary>
    Public Sub PrintZR(strTischNr As String, strPrinter As String)

        ' An empty table number prints nothing.
        If strTischNr = "" Then Exit Sub

        ' Merging here follows CombineZwischenrechnung, separate from the setting used for final
        ' bills.
        Dim iZuatenPrint As Int32 = INI_ReadValueFromSettFile("GLOBAL", "ZutatenPrint", "")
        Dim iBeilagenPrint As Int32 = INI_ReadValueFromSettFile("GLOBAL", "BeilagenPrint", "")
        Dim iCombine As Int32 = INI_ReadValueFromSettFile("GLOBAL", "CombineZwischenrechnung", "")

        Dim conny As OleDb.OleDbConnection = DBHelper.GetConnection()
        Dim Rec As OleDb.OleDbDataReader
        Dim Cmd As OleDb.OleDbCommand

        Dim iEbeneID As Int32 = 0
        Dim dMitarbeiter As Int32 = 0
        Dim strKasse As String = "0"
        Try
            ' The table number is passed as an integer; text that is not a number throws here, and
            ' the Catch leaves level 0, staff 0 and till "0".
            Cmd = New OleDb.OleDbCommand("SELECT EbeneID, PersonalID, KassenID FROM TBL_TISCHE WHERE TischNr = ?", conny)
            Cmd.Parameters.AddWithValue("@TischNr", CInt(strTischNr))
            conny.Open()
            Rec = Cmd.ExecuteReader()
            ' With several rows for the table, the last one supplies level, staff and till.
            While Rec.Read
                iEbeneID = IIf(IsDBNull(Rec("EbeneID")), 0, Rec("EbeneID"))
                dMitarbeiter = IIf(IsDBNull(Rec("PersonalID")), 0, Rec("PersonalID"))
                strKasse = IIf(IsDBNull(Rec("KassenID")), "0", Rec("KassenID"))
            End While
            conny.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
        End Try

        ' Table number and level produce the text printed under the title; a blank result prints
        ' nothing there.
        Dim strTische As String = BonTitleText(strTischNr, iEbeneID, 1)
        Dim strBediener As String
        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            ' Unlike PrintFromBonNr, the third argument is 1 here.
            strBediener = setPersonalName(dMitarbeiter, 1, 1, strKasse)
        Else
            strBediener = dMitarbeiter
        End If

        ' Rate table as in PrintFromBonNr: column 1 holds the rate text, 3 the gross turnover.
        Dim vWaren(11, 3) As String
        Dim iDS As Int32 = 0
        Try
            Cmd = New OleDb.OleDbCommand("SELECT ID, tax, bez From TBL_TAX ORDER BY tax", conny)
            conny.Open()
            Rec = Cmd.ExecuteReader()
            While Rec.Read
                ' Every TBL_TAX row is kept, equal rates included, and only the rate and turnover
                ' columns are filled; the print loop adds an amount to each row with a matching
                ' rate.
                vWaren(iDS, 1) = IIf(IsDBNull(Rec("tax")), "0", Rec("tax"))
                vWaren(iDS, 3) = "0"
                iDS += 1
            End While
            conny.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
        End Try

        ' Columns as in PrintFromBonNr: ID, PLU or ZT/BL, Name, Menge, Preis, MwSt.
        Dim lvReceiptList As New ListView
        lvReceiptList.View = View.Details
        For Each strSpalte As String In {"ID", "PLU", "Name", "Menge", "Preis", "MwSt."}
            lvReceiptList.Columns.Add(strSpalte, 50, HorizontalAlignment.Left)
        Next

        ' Sorting by PLU, name and price puts equal items next to each other for merging.
        Dim strSQL As String = "SELECT [ID], tpPLU, tpProdName, tpProdVol, tpProdPrice, tpProdTax2, tpZutaten, tpBeilage FROM TBL_TEMP WHERE tpBonID = ? ORDER BY " &
            IIf(iCombine = 1, "tpPLU ASC, tpProdName ASC, tpProdPrice ASC", "[ID] ASC")
        ' lvArtikel always points at the last main line added, so extra and side rows in between
        ' do not stop a merge.
        Dim lvArtikel As ListViewItem = Nothing
        Dim strZutatenID As String = ""
        Dim strBeilagenID As String = ""
        Try
            Cmd = New OleDb.OleDbCommand(strSQL, conny)
            ' TBL_TEMP rows of the table are found by tpBonID equal to the table number.
            Cmd.Parameters.AddWithValue("@tpBonID", CInt(strTischNr))
            conny.Open()
            Rec = Cmd.ExecuteReader()
            While Rec.Read
                ' With CombineZwischenrechnung 1, a row equal in name, price, extras and sides to
                ' the one before adds its quantity to that line.
                If iCombine = 1 AndAlso lvArtikel IsNot Nothing AndAlso
                        lvArtikel.SubItems(2).Text = Rec("tpProdName").ToString AndAlso
                        lvArtikel.SubItems(4).Text = Rec("tpProdPrice").ToString AndAlso
                        strZutatenID = Rec("tpZutaten").ToString AndAlso
                        strBeilagenID = Rec("tpBeilage").ToString Then
                    ' The line's quantity is replaced by the sum, e.g. "1" plus 2 becomes "3"; the
                    ' ID, PLU and rate stay those of the first row.
                    lvArtikel.SubItems(3).Text = CDbl(lvArtikel.SubItems(3).Text) + CDbl(Rec("tpProdVol").ToString)
                Else
                    ' A new main line; its extras and sides stored here are what the next row is
                    ' compared against.
                    lvArtikel = lvReceiptList.Items.Add(Rec("ID").ToString)
                    lvArtikel.SubItems.Add(Rec("tpPLU").ToString)
                    lvArtikel.SubItems.Add(Rec("tpProdName").ToString)
                    lvArtikel.SubItems.Add(Rec("tpProdVol").ToString)
                    lvArtikel.SubItems.Add(Rec("tpProdPrice").ToString)
                    lvArtikel.SubItems.Add(Rec("tpProdTax2").ToString)

                    strZutatenID = Rec("tpZutaten").ToString
                    strBeilagenID = Rec("tpBeilage").ToString
                    ' Extra and side rows get only the marker and the name, which is all the print
                    ' loop reads from them.
                    If strZutatenID <> "" Then
                        For Each strZutat As String In Split(strZutatenID, ",")
                            Dim lvitm As ListViewItem = lvReceiptList.Items.Add("")
                            lvitm.SubItems.Add("ZT")
                            lvitm.SubItems.Add(ZutatenFromID(Left(Trim(strZutat), 1), Mid(Trim(strZutat), 2)))
                        Next
                    End If
                    If strBeilagenID <> "" Then
                        For Each strBeilage As String In Split(strBeilagenID, "##")
                            Dim lvitm As ListViewItem = lvReceiptList.Items.Add("")
                            lvitm.SubItems.Add("BL")
                            lvitm.SubItems.Add("BL: " & strBeilage)
                        Next
                    End If
                End If
            End While
            conny.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
        End Try

        ' Printer settings of the profile, as in PrintFromBonNr.
        Dim iProfil As Int32 = Array.IndexOf({"1", "2", "3"}, INI_ReadValueFromSettFile("DRUCKER", strPrinter, ""))
        If iProfil < 0 Then Exit Sub
        ' The prefix builds the key names, so profile "2" reads KPInitializes, KPCutter, KPFont
        ' and so on.
        Dim strKurz As String = {"BP", "KP", "TP"}(iProfil)
        Dim strDrucker As String = INI_ReadValueFromSettFile("DRUCKER", {"BonPrinter", "KuechenPrinter", "ThekePrinter"}(iProfil), "")
        Dim strInitialize As String = INI_ReadValueFromSettFile("DRUCKER", strKurz & "Initializes", "")
        Dim strCutPaper As String = INI_ReadValueFromSettFile("DRUCKER", strKurz & "Cutter", "")
        Dim strFont As String = INI_ReadValueFromSettFile("DRUCKER", strKurz & "Font", "")
        Dim strTitleFont As String = INI_ReadValueFromSettFile("DRUCKER", strKurz & "TitleFont", "")
        Dim strLineFeed As String = INI_ReadValueFromSettFile("DRUCKER", strKurz & "Linefeed", "")
        Dim strPapierText As Int32 = INI_ReadValueFromSettFile("DRUCKER", strKurz & "Paper", "")

        ' Same separator width rule as PrintFromBonNr: half the paper setting plus 4, rounded to
        ' even.
        Dim iLine As Int32 = (strPapierText / 2) + 4
        Dim strLine As String = New String("-", iLine)
        Dim strLine2 As String = New String("=", iLine)
        Dim strDSpace As String = New String(" ", 30)
        Dim strBonWaehrungSm As String = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        Dim myEncoder As Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        ' The Bon settings of section BON are always used here; there is no BBeleg mode.
        Dim strHeaderFont As Int32 = INI_ReadValueFromSettFile("BON", "BonHeaderFont", "")
        Dim strInhaltFont As Int32 = INI_ReadValueFromSettFile("BON", "BonInhaltFont", "")
        Dim strFooterFont As Int32 = INI_ReadValueFromSettFile("BON", "BonFooterFont", "")
        Dim strBonHeaderFile As String = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), myEncoder)
        Dim strBonFooterFile As String = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), myEncoder)
        ' ESC a takes 0 left, 1 centred, 2 right; the settings 1 and 2 are swapped as elsewhere.
        Dim strHeaderNachher As Int32 = 0
        Select Case CInt(INI_ReadValueFromSettFile("BON", "BonHeaderPosition", ""))
            Case 1 : strHeaderNachher = 2
            Case 2 : strHeaderNachher = 1
        End Select
        Dim strFooterNachher As Int32 = 0
        Select Case CInt(INI_ReadValueFromSettFile("BON", "BonFooterPosition", ""))
            Case 1 : strFooterNachher = 2
            Case 2 : strFooterNachher = 1
        End Select

        Dim hPrinter As Long
        ' If the printer cannot be opened, the method ends without output.
        If RawPrinterHelper.OpenPrinter(strDrucker, hPrinter, 0) = 0 Then Exit Sub

        ' Only the job name is set; the other DOCINFO fields keep their defaults.
        Dim di As New DOCINFO
        di.pDocName = "AAAAAA"
        RawPrinterHelper.StartDocPrinter(hPrinter, 1, di)
        RawPrinterHelper.StartPagePrinter(hPrinter)

        ' The sequence matches PrintFromBonNr, but without a top logo and with "Zwischenrechnung"
        ' as the title instead of the bon number.
        Dim sBuffer As String = changeChar(strInitialize)
        sBuffer = sBuffer & Chr(27) & "=" & Chr(1)
        sBuffer = sBuffer & Chr(27) & "a" & Chr(strHeaderNachher)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(strHeaderFont)
        sBuffer = sBuffer & ConvertToZeichen(LTrim(strBonHeaderFile)) & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
        sBuffer = sBuffer & Chr(27) & "a" & Chr(0)

        sBuffer = sBuffer & Chr(27) & "!" & changeChar(strTitleFont)
        sBuffer = sBuffer & ConvertToZeichen("Zwischenrechnung") & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
        If Trim(strTische) <> "" Then
            sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
            sBuffer = sBuffer & ConvertToZeichen(strTische) & changeChar(strLineFeed)
        End If
        sBuffer = sBuffer & strLine & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(strInhaltFont)

        Dim dGesamtSumme As Double = 0
        ' Same rules as the PrintFromBonNr print loop: DL prints nothing, ZT and BL follow their
        ' settings, FRTEXT always prints, and every other row is a main item that counts toward
        ' the totals.
        For Each lvitm As ListViewItem In lvReceiptList.Items
            Select Case lvitm.SubItems(1).Text
                Case "DL"
                Case "ZT"
                    If iZuatenPrint = 1 Then sBuffer = sBuffer & "    " & ConvertToZeichen(lvitm.SubItems(2).Text) & changeChar(strLineFeed)
                Case "BL"
                    If iBeilagenPrint = 1 Then sBuffer = sBuffer & "    " & ConvertToZeichen(lvitm.SubItems(2).Text) & changeChar(strLineFeed)
                Case "FRTEXT"
                    sBuffer = sBuffer & "    " & ConvertToZeichen(lvitm.SubItems(2).Text) & changeChar(strLineFeed)
                Case Else
                    sBuffer = sBuffer & ConvertToZeichen(GetBonFormule(lvitm)) & changeChar(strLineFeed)
                    ' Gross of the line from the text columns, e.g. price 4.00 and quantity 2 give
                    ' 8.00.
                    Dim dMwStMenge As Double = lvitm.SubItems(4).Text * lvitm.SubItems(3).Text
                    For j = 0 To UBound(vWaren)
                        ' Adds to every rate row whose text equals the item's rate text.
                        If vWaren(j, 1) = lvitm.SubItems(5).Text Then
                            vWaren(j, 3) = CDbl(vWaren(j, 3)) + dMwStMenge
                        End If
                    Next
                    dGesamtSumme = dGesamtSumme + dMwStMenge
            End Select
        Next

        sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
        sBuffer = sBuffer & strLine & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & changeChar(strTitleFont)
        sBuffer = sBuffer & ConvertToZeichen("Gesamt") & " " & ConvertToZeichen(strBonWaehrungSm) & ": " & Format(dGesamtSumme, "#,##0.00;") & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
        sBuffer = sBuffer & strLine2 & changeChar(strLineFeed)

        sBuffer = sBuffer & Chr(27) & "!" & changeChar(strFont)
        sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
        sBuffer = sBuffer & ConvertToZeichen("MwSt.% |  Brutto  |  Netto  |   Steuer") & changeChar(strLineFeed)
        For i = 0 To UBound(vWaren)
            ' Net and tax are derived from the gross of each rate, as in PrintFromBonNr.
            If vWaren(i, 3) <> 0 And vWaren(i, 1) <> 0 Then
                sBuffer = sBuffer & Microsoft.VisualBasic.Right("    " & strDSpace & vWaren(i, 1), 5) & "% |"
                sBuffer = sBuffer & Microsoft.VisualBasic.Right("        " & strDSpace & Format(CDbl(vWaren(i, 3)), "#,##0.00;"), 9) & " |"
                sBuffer = sBuffer & Microsoft.VisualBasic.Right("        " & strDSpace & Format(CDbl(vWaren(i, 3)) * 100 / (100 + CDbl(vWaren(i, 1))), "#,##0.00;"), 8) & " |"
                sBuffer = sBuffer & Microsoft.VisualBasic.Right("     " & strDSpace & Format(CDbl(vWaren(i, 3)) - Math.Round(CDbl(vWaren(i, 3)) * 100 / (100 + CDbl(vWaren(i, 1))), 2), "#,##0.00;"), 8) & changeChar(strLineFeed)
            End If
        Next
        sBuffer = sBuffer & Chr(27) & "d" & Chr(1)

        ' The current date and time are printed, since no stored order date exists yet.
        sBuffer = sBuffer & ConvertToZeichen("Datum") & " " & Date.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(strLineFeed)
        sBuffer = sBuffer & ConvertToZeichen("Bediener:") & " " & ConvertToZeichen(strBediener) & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(0)

        ' Footer text follows directly after the staff line; no payment line or TSE data is
        ' printed.
        sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
        sBuffer = sBuffer & Chr(27) & "a" & Chr(strFooterNachher)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(strFooterFont)
        sBuffer = sBuffer & ConvertToZeichen(Trim(strBonFooterFile)) & changeChar(strLineFeed)
        sBuffer = sBuffer & Chr(27) & "!" & Chr(0)
        sBuffer = sBuffer & Chr(27) & "d" & Chr(1)
        ' The cutter sequence ends the job; no drawer command follows.
        sBuffer = sBuffer & changeChar(strCutPaper)

        ' The bytes-written argument is passed as 0 and the results of these calls are not
        ' checked.
        RawPrinterHelper.WritePrinter(hPrinter, sBuffer, Len(sBuffer), 0)
        RawPrinterHelper.EndPagePrinter(hPrinter)
        RawPrinterHelper.EndDocPrinter(hPrinter)
        RawPrinterHelper.ClosePrinter(hPrinter)

    End Sub

End Module
