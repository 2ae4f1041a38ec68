''' <summary>
''' The window's jobs on the database: start, "suchen" and "Bon speichern".
''' </summary>
Public Class TillTests
    Public Sub New()
        ' Each test books, alters triggers or renames tables, so it starts from Till.Reset.
        Till.Reset()
    End Sub

    <Fact>
    Public Sub StartFillsGuestCountsAndActivePaymentMethods()
        ' ZMAKTIV 0 keeps this method out of the combo.
        Till.Exec("INSERT INTO TBL_ZAHLUNG (ZMID, ZMNAME, ZMAKTIV, ZMBAR) VALUES (4, 'Rechnung', 0, 0)")
        Using frm As Form1 = Till.OpenForm()
            Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) CStr(i)), Till.Ctl(Of ComboBox)(frm, "ComboBox2").Items.Cast(Of String)())
            Dim cboZahlung As ComboBox = Till.Ctl(Of ComboBox)(frm, "ComboBox1")
            ' Items are KeyValuePair entries of ZMID and ZMNAME in ZMID order. With no title the
            ' first entry, Bar, is selected.
            Assert.Equal({"Bar", "EC-Karte", "Kreditkarte"}, cboZahlung.Items.Cast(Of KeyValuePair(Of String, String)).Select(Function(p) p.Value))
            Assert.Equal("Bar", cboZahlung.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SuchenListsTheTablesOpenItems()
        Till.Item(5, "Schnitzel", 12.5, 1, 1)
        ' Table 6's Pils must not appear when table 5 is searched.
        Till.Item(5, "Apfelschorle", 3, 2, 2, dTax:=7, dTax2:=7)
        Till.Item(6, "Pils", 3.8, 1, 2)
        Using frm As Form1 = Till.OpenForm()
            Till.Ctl(Of TextBox)(frm, "txtTischNr").Text = "5"
            Till.Ctl(Of Button)(frm, "cmdArtSearch").PerformClick()
            Dim lvSearch As ListView = Till.Ctl(Of ListView)(frm, "lvSearch")
            ' Columns 1 to 3 hold name, price and quantity, with the price unformatted ("12.5",
            ' "3").
            Assert.Equal({"Schnitzel|12.5|1", "Apfelschorle|3|2"},
                         lvSearch.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text & "|" & i.SubItems(2).Text & "|" & i.SubItems(3).Text))
        End Using
    End Sub

    ''' <summary>
    ''' Books a table with items at 19 % and 7 % and a customer discount of 10 %: the header row holds
    ''' the total before the discount, each item gets a row, each rate a negative discount row.
    ''' </summary>
    <Fact>
    Public Sub BonSpeichernBooksTheTableAsAPaidReceipt()
        ' Table 5 has settMode 1, no level, customer 3 with 10 % discount, and operator 7.
        Till.Exec("INSERT INTO TBL_TISCHE (TischNr, KassenID, settMode, EbeneID, KundenNr, KundenRabatt, PersonalID) VALUES (5, '0', 1, 0, 3, 10, 7)")
        Till.Exec("INSERT INTO tbl_kunden (oKID, KNummer, KFirma, KName) VALUES (3, 'K3', NULL, 'Meier')")
        ' Status 0 and price 20; the booking must turn this into status 1 with GS_WERT 20.
        Till.Exec("INSERT INTO TBL_GS (GS_NAME, GS_PRICE, GS_STATUS) VALUES ('GS100', 20, 0)")
        Till.Item(5, "Schnitzel", 12.5, 2, 1, dTax:=7, dTax2:=19)
        Till.Item(5, "Apfelschorle", 3, 1, 2, dTax:=7, dTax2:=7)
        Till.Item(5, "Gutschein", 20, 1, 2, strPLU:="GSR", dTax:=0, dTax2:=0, strEAN:="GS100")
        Using frm As Form1 = Till.OpenForm()
            Till.Ctl(Of TextBox)(frm, "txtTischNr").Text = "5"
            Till.Ctl(Of TextBox)(frm, "txtTrinkgeld").Text = "2"
            Till.Ctl(Of Button)(frm, "cmdSaveBon").PerformClick()
        End Using

        Dim strBon As String = Till.Rows("SELECT Rechnungsnr, Summe, Cashmode, CASHNr, Trinkgeld, KundenRabatt, PersonalID, TischText, KundenText FROM TBL_BESTELLUNGEN",
                                         "Rechnungsnr,Summe,Cashmode,CASHNr,Trinkgeld,KundenRabatt,PersonalID,TischText,KundenText").Single()
        ' Summe 48 = 2 × 12.50 + 3.00 + 20.00, taken before the discount. KundenText has the
        ' number line and then Meier, because the NULL company adds no line.
        Assert.Equal("00001|48|Bar|1|2|10|7|5|Kunden-Nr.: K3" & vbCrLf & "Meier", strBon)
        ' Schnitzel is stored at its second rate, 19. The discount rows are 10 % of 3.00 = -0.30
        ' at 7 and 10 % of 25.00 = -2.50 at 19. The voucher line gets no discount row.
        Assert.Equal({"100|Schnitzel|12.50|19|2", "100|Apfelschorle|3.00|7|1", "GSR|Gutschein|20.00|0|1", "KRT|K-Rabatt 10%|-0.30|7|1", "KRT|K-Rabatt 10%|-2.50|19|1"},
                     Till.Rows("SELECT PLU, ProdName, ProdPrice, ProdTax, ProdVol FROM TBL_VWAREN WHERE BonNr = 1 ORDER BY ID", "PLU,ProdName,ProdPrice,ProdTax,ProdVol"))
        Assert.Equal("1|20", Till.Rows("SELECT GS_STATUS, GS_WERT FROM TBL_GS", "GS_STATUS,GS_WERT").Single())
        Dim lstLog As List(Of String) = Till.Rows("SELECT Aktion FROM TBL_AUSWERTUNG ORDER BY ID", "Aktion", DBHelper.GetConnectionProtokoll())
        Assert.Equal("Bon erstellen: 00001", lstLog.First())
        ' The booking's own entry comes first, and six entries are written in all.
        Assert.Equal(6, lstLog.Count)
    End Sub

    ''' <summary>
    ''' A booking that cannot be written whole says so and stops: no number kept, no header, an
    ''' item that fails, items that cannot be loaded. A table number that is no number books nothing.
    ''' </summary>
    <Fact>
    Public Sub BonSpeichernStopsWithAMessageWhenItCannotBook()
        Till.Item(5, "Schnitzel", 12.5, 1, 1)
        Till.Item(5, "Pils", 3.8, 1, 2)
        Using frm As Form1 = Till.OpenForm()
            Dim save As Action = Sub() Till.Ctl(Of Button)(frm, "cmdSaveBon").PerformClick()
            Till.Ctl(Of TextBox)(frm, "txtTischNr").Text = "fuenf"
            ' A table number that is not a number books nothing and shows no message.
            Assert.Equal(0, Till.ClosingMessages(save))
            Till.Ctl(Of TextBox)(frm, "txtTischNr").Text = "5"
            ' Each trigger breaks one step in turn: keeping the number, writing the header,
            ' writing the Pils item. Each must end in exactly one message.
            For Each strTrigger In {"BEFORE UPDATE ON tbl_BonNr", "BEFORE INSERT ON TBL_BESTELLUNGEN", "BEFORE INSERT ON TBL_VWAREN WHEN NEW.ProdName = 'Pils'"}
                Till.Exec("CREATE TRIGGER gesperrt " & strTrigger & " BEGIN SELECT RAISE(ABORT, 'gesperrt'); END")
                Assert.Equal(1, Till.ClosingMessages(save))
                Till.Exec("DROP TRIGGER gesperrt")
            Next
            ' With TBL_TEMP renamed the items cannot be loaded, which must also give one message.
            Till.Exec("ALTER TABLE TBL_TEMP RENAME TO TBL_ALT")
            Assert.Equal(1, Till.ClosingMessages(save))
        End Using
        ' After all the attempts, exactly one header, 00002, and one item, Schnitzel, are left.
        Assert.Equal("00002", Till.Rows("SELECT Rechnungsnr FROM TBL_BESTELLUNGEN", "Rechnungsnr").Single())
        Assert.Equal("Schnitzel", Till.Rows("SELECT ProdName FROM TBL_VWAREN", "ProdName").Single())
    End Sub

    <Fact>
    Public Sub BonSpeichernBooksPastAVoucherThatCannotBeMarked()
        Till.Exec("INSERT INTO TBL_GS (GS_NAME, GS_PRICE) VALUES ('GS100', 20)")
        ' The trigger makes marking the voucher fail, yet both lines must still be booked.
        Till.Exec("CREATE TRIGGER gesperrt BEFORE UPDATE ON TBL_GS BEGIN SELECT RAISE(ABORT, 'gesperrt'); END")
        Till.Item(5, "Gutschein", 20, 1, 2, strPLU:="GSR", strEAN:="GS100")
        Till.Item(5, "Pils", 3.8, 1, 2)
        Using frm As Form1 = Till.OpenForm()
            Till.Ctl(Of TextBox)(frm, "txtTischNr").Text = "5"
            Till.Ctl(Of Button)(frm, "cmdSaveBon").PerformClick()
        End Using
        Assert.Equal({"Gutschein", "Pils"}, Till.Rows("SELECT ProdName FROM TBL_VWAREN ORDER BY ID", "ProdName"))
    End Sub

    <Fact>
    Public Sub AusserHausTakesTheTakeAwayRate()
        Till.Item(5, "Schnitzel", 12.5, 1, 1, dTax:=7, dTax2:=19)
        Using frm As Form1 = Till.OpenForm()
            Till.Ctl(Of TextBox)(frm, "txtTischNr").Text = "5"
            ' The take-away choice stores the first rate, 7, instead of the second rate, 19.
            Till.Ctl(Of RadioButton)(frm, "RadioButton2").PerformClick()
            Till.Ctl(Of Button)(frm, "cmdSaveBon").PerformClick()
        End Using
        Assert.Equal("7", Till.Rows("SELECT ProdTax FROM TBL_VWAREN", "ProdTax").Single())
    End Sub
End Class
