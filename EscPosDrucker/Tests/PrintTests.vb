''' <summary>
''' The print jobs, pressed as Form1's buttons. The printer stand-in appends each document to
''' "printer name.prn": BonDrucker, KuechenDrucker and ThekenDrucker in the shipped settings.
''' </summary>
Public Class PrintTests
    ''' <summary>
    ''' Till.Reset deletes both databases, copies the shipped config.ini back and removes every .prn
    ''' file. Settings that one test writes, such as CopyRechnungPrint or SaldoTalon, therefore
    ''' never reach the next test.
    ''' </summary>
    Public Sub New()
        Till.Reset()
    End Sub

    ''' <summary>
    ''' fields is read in pairs of control name and text, so ("TextBox2", "00001") puts 00001 into
    ''' TextBox2. An odd count throws on fields(i + 1). Every box is filled before the click, so the
    ''' handler sees all of them.
    ''' </summary>
    Private Shared Sub Press(ByVal frm As Form1, ByVal strButton As String, ParamArray fields() As String)
        For i As Integer = 0 To fields.Length - 1 Step 2
            Till.Ctl(Of TextBox)(frm, fields(i)).Text = fields(i + 1)
        Next
        Till.Ctl(Of Button)(frm, strButton).PerformClick()
    End Sub

    ''' <summary>
    ''' Table 5 booked by "Bon speichern" as receipt 00001.
    ''' </summary>
    Private Shared Sub BookTable(ByVal frm As Form1)
        ' Two Schnitzel at 12.50 in mode 1 and one Apfelschorle at 3.00 in mode 2 with second rate
        ' 7 give 25.00 + 3.00 = 28.00. They also give one 7 % and one 19 % tax row.
        Till.Item(5, "Schnitzel", 12.5, 2, 1)
        Till.Item(5, "Apfelschorle", 3, 1, 2, dTax2:=7)
        ' On a fresh database the first kept number is "00000" + 1, so this booking becomes
        ' receipt 00001, the number the print buttons then ask for.
        Press(frm, "cmdSaveBon", "txtTischNr", "5")
    End Sub

    <Fact>
    Public Sub BonDruckenPrintsTheReceiptAndItsCopy()
        ' A value of 1 asks for a copy after the receipt.
        ModFunctions.INI_WriteValueToSettFile("DRUCKER", "CopyRechnungPrint", "1")
        Using frm As Form1 = Till.OpenForm()
            BookTable(frm)
            Press(frm, "Button18", "TextBox2", "00001")
        End Using
        Dim strBon As String = Till.Printed("BonDrucker")
        ' Splitting on the header and subtracting one counts its occurrences. Two means both the
        ' receipt and its copy went to BonDrucker.prn.
        Assert.Equal(2, strBon.Split({"Rechnung: 00001"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("Gasthaus zur Kasse", strBon)
        Assert.Contains("2x  Schnitzel                    25.00" & vbLf, strBon)
        Assert.Contains("1x  Apfelschorle                  3.00" & vbLf, strBon)
        Assert.Contains("Gesamt EUR: 28.00", strBon)
        ' Tax rows read rate, gross, net and tax. For 7 %, 3.00 / 1.07 gives 2.80 net and leaves
        ' 0.20 tax. For 19 %, 25.00 / 1.19 gives 21.01 net and leaves 3.99 tax. The Apfelschorle
        ' lands under 7 %, the rate given as dTax2.
        Assert.Contains("    7% |     3.00 |    2.80 |    0.20" & vbLf, strBon)
        Assert.Contains("   19% |    25.00 |   21.01 |    3.99" & vbLf, strBon)
        ' The drawer opens with the receipt only, not with its copy.
        Assert.Equal(1, strBon.Split({Chr(27) & "p" & Chr(0)}, StringSplitOptions.None).Length - 1)
    End Sub

    ''' <summary>
    ''' A missing copy setting prints no copy; a thirteenth tax rate is shown as an error and the
    ''' receipt still lists its items; a receipt whose items are all cancelled prints empty.
    ''' </summary>
    <Fact>
    Public Sub BonDruckenCopesWithAMissingSettingTooManyRatesAndCancelledItems()
        Dim strConfig As String = Till.DataFile("config.ini")
        ' Dropping the line leaves the key missing, which must still print one receipt and no
        ' copy.
        IO.File.WriteAllLines(strConfig, IO.File.ReadAllLines(strConfig).Where(Function(l) Not l.StartsWith("CopyRechnungPrint")))
        Using frm As Form1 = Till.OpenForm()
            BookTable(frm)
            ' iTax + 20 gives rates 23 to 33, so no new rate collides with the 7 and 19 the items
            ' use.
            For iTax As Integer = 3 To 13
                Till.Exec("INSERT INTO TBL_TAX (ID, tax, bez) VALUES (?, ?, 'MwSt.')", iTax, iTax + 20)
            Next
            ' The single message is the rate error. The single Gesamt line shows the receipt still
            ' printed, once and without a copy.
            Assert.Equal(1, Till.ClosingMessages(Sub() Press(frm, "Button18", "TextBox2", "00001")))
            Assert.Equal(1, Till.Printed("BonDrucker").Split({"Gesamt EUR: 28.00"}, StringSplitOptions.None).Length - 1)
            ' Storno '1' on every booked line cancels all items, so the reprint totals 0.00.
            Till.Exec("UPDATE TBL_VWAREN SET Storno = '1'")
            ' The messages are closed but not counted here, so a box cannot block the reprint.
            Till.ClosingMessages(Sub() Press(frm, "Button18", "TextBox2", "00001"))
        End Using
        Assert.Contains("Gesamt EUR: 0.00", Till.Printed("BonDrucker"))
    End Sub

    <Fact>
    Public Sub BewirtungsbelegTakesTheBBelegLayout()
        Using frm As Form1 = Till.OpenForm()
            BookTable(frm)
            Press(frm, "Button15", "TextBox2", "00001")
        End Using
        Dim strBon As String = Till.Printed("BonDrucker")
        Assert.Contains("Bewirtungsbeleg", strBon)
        Assert.Contains("Anlass der Bewirtung", strBon)
        Assert.Contains("Gesamt EUR: 28.00", strBon)
    End Sub

    <Fact>
    Public Sub AnUnknownOrEmptyReceiptNumberPrintsNothing()
        Using frm As Form1 = Till.OpenForm()
            ' 00042 was never booked and "" names no receipt. Each press shows one message and
            ' writes nothing, so Printed returns "" because no BonDrucker.prn exists.
            Assert.Equal(1, Till.ClosingMessages(Sub() Press(frm, "Button18", "TextBox2", "00042")))
            Assert.Equal(1, Till.ClosingMessages(Sub() Press(frm, "Button18", "TextBox2", "")))
        End Using
        Assert.Equal("", Till.Printed("BonDrucker"))
    End Sub

    <Fact>
    Public Sub SaldoPrintsNewKitchenAndBarItemsOnce()
        ' Mode 1 lines go to the kitchen and mode 2 lines to the bar, so Pils must stay off the
        ' kitchen slip.
        Till.Item(5, "Schnitzel", 12.5, 2, 1)
        Till.Item(5, "Pommes", 4, 1, 1)
        Till.Item(5, "Pils", 3.8, 1, 2)
        Using frm As Form1 = Till.OpenForm()
            Press(frm, "Button21", "TextBox1", "5")
            Dim strKueche As String = Till.Printed("KuechenDrucker")
            Assert.Contains("Bestellung-K" & Chr(129) & "che 1", strKueche)
            Assert.Contains(" 2 x Schnitzel", strKueche)
            Assert.Contains(" 1 x Pommes", strKueche)
            Assert.DoesNotContain("Pils", strKueche)
            ' Slip numbers come from GLOBAL/Bonnummer: the kitchen slip gets 1, the bar slip 2,
            ' and the counter is left at 2.
            Assert.Contains("Bestellung-Theke 2", Till.Printed("ThekenDrucker"))
            Assert.Contains(" 1 x Pils", Till.Printed("ThekenDrucker"))
            Assert.Equal("2", ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", ""))

            ' Printed items are marked: a second Saldo has nothing new; one more Pils is new.
            Press(frm, "Button21", "TextBox1", "5")
            Assert.Equal(strKueche, Till.Printed("KuechenDrucker"))
            ' Raising the volume to 2 leaves one Pils above what was already printed, so only a
            ' bar slip follows, numbered 3.
            Till.Exec("UPDATE TBL_TEMP SET tpProdVol = 2 WHERE tpProdName = 'Pils'")
            Press(frm, "Button21", "TextBox1", "5")
            Assert.Contains("Bestellung-Theke 3", Till.Printed("ThekenDrucker"))
        End Using
    End Sub

    <Fact>
    Public Sub StornoSlipNamesTheTablesOperator()
        Till.Exec("INSERT INTO TBL_TISCHE (TischNr, KassenID, PersonalID) VALUES (5, '0', 7)")
        ' Called without the window. The operator comes from table 5's TBL_TISCHE row, PersonalID
        ' 7.
        modPrint.PrintStornoOrder("5", "Schnitzel", "1", "KuechenPrint")
        Assert.Contains("Bediener:7", Till.Printed("KuechenDrucker"))
    End Sub

    <Fact>
    Public Sub SaldoPrintsATalonAUnitWhenSaldoTalonIsOne()
        ' With SaldoTalon 1, two Schnitzel give two kitchen talons at the unit price 12.5 and one
        ' Pils gives one bar talon. The second press adds none, so the counts stay 2 and 1.
        ModFunctions.INI_WriteValueToSettFile("GLOBAL", "SaldoTalon", "1")
        Till.Item(5, "Schnitzel", 12.5, 2, 1)
        Till.Item(5, "Pils", 3.8, 1, 2)
        Using frm As Form1 = Till.OpenForm()
            Press(frm, "Button21", "TextBox1", "5")
            Press(frm, "Button21", "TextBox1", "5")
        End Using
        Dim strKueche As String = Till.Printed("KuechenDrucker")
        Assert.Equal(2, strKueche.Split({"Bon Nr."}, StringSplitOptions.None).Length - 1)
        Assert.Contains("Schnitzel    12.5 EUR", strKueche)
        Assert.Equal(1, Till.Printed("ThekenDrucker").Split({"Bon Nr."}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub ZwischenrechnungMergesEqualItems()
        Till.Item(5, "Schnitzel", 12.5, 1, 1)
        Till.Item(5, "Pils", 3.8, 1, 2)
        Till.Item(5, "Schnitzel", 12.5, 1, 1)
        Using frm As Form1 = Till.OpenForm()
            ' The second press has no table number and prints nothing, so exactly one
            ' Zwischenrechnung is expected.
            Press(frm, "Button22", "TextBox1", "5")
            Press(frm, "Button22", "TextBox1", "")
        End Using
        Dim strBon As String = Till.Printed("BonDrucker")
        Assert.Equal(1, strBon.Split({"Zwischenrechnung"}, StringSplitOptions.None).Length - 1)
        ' The two single Schnitzel lines merge into 2x at 25.00. With Pils the total is 28.80, and
        ' 28.80 / 1.19 gives 24.20 net and 4.60 tax.
        Assert.Contains("2x  Schnitzel                    25.00" & vbLf, strBon)
        Assert.Contains("1x  Pils                          3.80" & vbLf, strBon)
        Assert.Contains("Gesamt EUR: 28.80", strBon)
        Assert.Contains("   19% |    28.80 |   24.20 |    4.60" & vbLf, strBon)
        Assert.DoesNotContain("  7% |", strBon)
        Assert.DoesNotContain("TSE", strBon)
    End Sub

    <Fact>
    Public Sub GutscheinDruckenPrintsTheVoucherAndMarksACopy()
        Till.Exec("INSERT INTO TBL_GS (GS_NAME, GS_CODE, GS_PRICE, GS_VON, GS_BIS) VALUES ('GS100', '400000000001', 25, '01.01.2027', '31.12.2027')")
        Using frm As Form1 = Till.OpenForm()
            ' Copy flag 0 prints no KOPIE mark; flag 1 prints one, so the mark appears once in the
            ' file.
            Press(frm, "cmdGSprint", "txtGSNr", "GS100", "txtGSCopy", "0")
            Assert.DoesNotContain("KOPIE", Till.Printed("BonDrucker"))
            Press(frm, "cmdGSprint", "txtGSNr", "GS100", "txtGSCopy", "1")
        End Using
        Dim strBon As String = Till.Printed("BonDrucker")
        Assert.Contains(" Gutschein: GS100", strBon)
        Assert.Contains(" Wert: 25.00 EUR", strBon)
        ' GS_CODE is sent inside a GS k barcode command and ended with Chr(0).
        Assert.Contains(Chr(29) & "k" & Chr(2) & "400000000001" & Chr(0), strBon)
        Assert.Contains(" von 01.01.2027 bis 31.12.2027", strBon)
        Assert.Equal(1, strBon.Split({"*** KOPIE ***"}, StringSplitOptions.None).Length - 1)
    End Sub

    ''' <summary>
    ''' A printer setting that picks no profile, or a profile whose printer has no name, prints nothing.
    ''' </summary>
    <Fact>
    Public Sub NoProfileOrNoPrinterNamePrintsNothing()
        Till.Exec("INSERT INTO TBL_GS (GS_NAME, GS_CODE, GS_PRICE) VALUES ('GS100', '400000000001', 25)")
        Till.Item(5, "Schnitzel", 12.5, 1, 1)
        Till.Item(5, "Pils", 3.8, 1, 2)
        ' Profile 9 and profile 0 select nothing, and the kitchen printer name is empty. Together
        ' they cover the summary's cases for the receipt, kitchen and bar printers.
        ModFunctions.INI_WriteValueToSettFile("DRUCKER", "RechnungPrint", "9")
        ModFunctions.INI_WriteValueToSettFile("DRUCKER", "KuechenPrinter", "")
        ModFunctions.INI_WriteValueToSettFile("DRUCKER", "ThekePrint", "0")
        Using frm As Form1 = Till.OpenForm()
            BookTable(frm)
            Press(frm, "Button18", "TextBox2", "00001")
            Press(frm, "Button22", "TextBox1", "5")
            Press(frm, "cmdGSprint", "txtGSNr", "GS100")
            Press(frm, "Button21", "TextBox1", "5")
        End Using
        ' Receipt, interim bill, voucher and Saldo together write no .prn file at all.
        Assert.Empty(IO.Directory.GetFiles(Environment.CurrentDirectory, "*.prn"))
        ' Bonnummer stays 0, so a Saldo that prints nothing uses up no slip number.
        Assert.Equal("0", ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", ""))
    End Sub
End Class
