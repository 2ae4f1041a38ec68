' Runs a table-based till screen. It prints and it books bills. The print buttons send receipts,
' kitchen and bar orders, talons and a report through modPrint to named printer settings, and they
' print an extra copy whenever the matching INI copy setting is non-zero. Booking loads a table's
' temporary items from TBL_TEMP into lvSearch and reads the tax rates from TBL_TAX and the table
' details from TBL_TISCHE. It then writes one TBL_BESTELLUNGEN header, one TBL_VWAREN row per item
' and, when the customer has a discount, a negative discount row for each tax rate with a non-zero
' share. lvSearch is the state shared by loading and booking: booking reads the subitem positions
' that LoadDataArtikel sets by index, so the two must change together. One OleDb connection is
' opened and closed around each statement.
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports EscPosDrucker.DBHelper
Imports EscPosDrucker.ModFunctions

Public Class Form1
    Declare Function GetAsyncKeyState Lib "user32.dll" (ByVal nVirtKey As Int32) As Int16

    ''' <summary>
    ''' Datum and Uhrzeit are set once, when the form instance is created, so they hold that moment
    ''' and not the time of later use.
    ''' </summary>
    Dim Datum As String = DateTime.Now.ToString("dd/MM/yyyy")
    Dim Uhrzeit As String = DateTime.Now.ToString("HH:mm:ss")
    ''' <summary>
    ''' Offers guest counts 1 to 10 with 1 preselected. ComboBox1 is filled by setZahlList, and
    ''' cmdSaveBon_Click casts its selected item to KeyValuePair(Of String, String), so the entries
    ''' must be of that type.
    ''' </summary>
    Public Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ComboBox2.Items.Clear()
        ComboBox2.Items.Add("1")
        ComboBox2.Items.Add("2")
        ComboBox2.Items.Add("3")
        ComboBox2.Items.Add("4")
        ComboBox2.Items.Add("5")
        ComboBox2.Items.Add("6")
        ComboBox2.Items.Add("7")
        ComboBox2.Items.Add("8")
        ComboBox2.Items.Add("9")
        ComboBox2.Items.Add("10")
        ' cmdSaveBon_Click converts ComboBox2.Text to an Integer, so the default must stay a
        ' numeric text.
        ComboBox2.Text = "1"
        setZahlList(ComboBox1, "")
    End Sub
    ''' <summary>
    ''' Prints the receipt whose number is in TextBox2 to the printer setting RechnungPrint, passing
    ''' 1 as the second argument; Button15 does the same with 2.
    ''' </summary>
    Public Sub Button18_Click(sender As Object, e As EventArgs) Handles Button18.Click

        ' The original goes out before the copy, and the last argument is "1" for the original and
        ' "0" for the copy.
        modPrint.PrintFromBonNr(TextBox2.Text, 1, "RechnungPrint", "1")

        ' The setting must hold a number, because comparing the text with 0 converts it; a missing
        ' one reads as 0. Any non-zero value prints a copy as well.
        If INI_ReadValueFromSettFile("DRUCKER", "CopyRechnungPrint", "0") <> 0 Then
            modPrint.PrintFromBonNr(TextBox2.Text, 1, "CopyRechnungPrint", "0")
        End If


    End Sub

    ''' <summary>
    ''' Same flow as Button18_Click, including the optional copy, but it passes 2 instead of 1 as
    ''' the second argument of PrintFromBonNr.
    ''' </summary>
    Public Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click
        modPrint.PrintFromBonNr(TextBox2.Text, 2, "RechnungPrint", "1")

        If INI_ReadValueFromSettFile("DRUCKER", "CopyRechnungPrint", "0") <> 0 Then
            modPrint.PrintFromBonNr(TextBox2.Text, 2, "CopyRechnungPrint", "0")
        End If
    End Sub

    ''' <summary>
    ''' Prints the order of the table in TextBox1, first to the kitchen and then to the bar. Each
    ''' group is printed, then copied as configured, and then recorded with SavePrintSaldo, using
    ''' group number 1 for the kitchen and 2 for the bar. Talons follow in the same pattern when
    ''' enabled.
    ''' </summary>
    Public Sub Button21_Click(sender As Object, e As EventArgs) Handles Button21.Click
        Dim TischNr As String = TextBox1.Text
        ' Without a numeric table number nothing is printed or marked.
        If Not IsNumeric(TischNr) Then Exit Sub
        ' The third argument, 1, is the same group number that SavePrintSaldo receives below, and
        ' txtKassenID2 supplies the till ID.
        modPrint.PrintOrder(TischNr, "KuechenPrint", 1, txtKassenID2.Text)
        If INI_ReadValueFromSettFile("DRUCKER", "CopyKuechenPrint", "0") <> 0 Then
            modPrint.PrintOrder(TischNr, "CopyKuechenPrint", 1, txtKassenID2.Text)
        End If
        ' The second kitchen copy has its own setting, so the original and up to two kitchen
        ' copies can print.
        If INI_ReadValueFromSettFile("DRUCKER", "CopyKuechenPrint2", "0") <> 0 Then
            modPrint.PrintOrder(TischNr, "CopyKuechenPrint2", 1, txtKassenID2.Text)
        End If
        ' CInt takes the table number checked above.
        SavePrintSaldo(1, CInt(TischNr))
        ' The bar group uses 2 in both PrintOrder and SavePrintSaldo, matching the 1 used for the
        ' kitchen.
        modPrint.PrintOrder(TischNr, "ThekePrint", 2, txtKassenID2.Text)
        If INI_ReadValueFromSettFile("DRUCKER", "CopyThekePrint", "0") <> 0 Then
            modPrint.PrintOrder(TischNr, "CopyThekePrint", 2, txtKassenID2.Text)
        End If
        SavePrintSaldo(2, CInt(TischNr))

        ' The setting must be numeric for CInt; a missing one reads as 0. Only the value 1 also
        ' prints talons, in the same kitchen-then-bar order.
        If CInt(INI_ReadValueFromSettFile("GLOBAL", "SaldoTalon", "0")) = 1 Then
            ' Unlike PrintOrder, PrintTalon takes no till ID, and the copy settings are the same
            ' ones the orders use.
            modPrint.PrintTalon(TischNr, "KuechenPrint", 1)
            If INI_ReadValueFromSettFile("DRUCKER", "CopyKuechenPrint", "0") <> 0 Then
                modPrint.PrintTalon(TischNr, "CopyKuechenPrint", 1)
            End If
            If INI_ReadValueFromSettFile("DRUCKER", "CopyKuechenPrint2", "0") <> 0 Then
                modPrint.PrintTalon(TischNr, "CopyKuechenPrint2", 1)
            End If
            ' The kitchen talons are recorded before any bar talon prints, so a failure in the bar
            ' part leaves the kitchen record in place.
            SavePrintTalon(1, CInt(TischNr))
            modPrint.PrintTalon(TischNr, "ThekePrint", 2)
            If INI_ReadValueFromSettFile("DRUCKER", "CopyThekePrint", "0") <> 0 Then
                modPrint.PrintTalon(TischNr, "CopyThekePrint", 2)
            End If
            SavePrintTalon(2, CInt(TischNr))
        End If

    End Sub

    ''' <summary>
    ''' Prints the report for the text in TextBox1, with no numeric check on that text, plus a copy
    ''' when CopyRechnungPrint is non-zero.
    ''' </summary>
    Public Sub Button22_Click(sender As Object, e As EventArgs) Handles Button22.Click
        modPrint.PrintZR(TextBox1.Text, "RechnungPrint")
        If INI_ReadValueFromSettFile("DRUCKER", "CopyRechnungPrint", "0") <> 0 Then
            modPrint.PrintZR(TextBox1.Text, "CopyRechnungPrint")
        End If

    End Sub


    ''' <summary>
    ''' Sets the pair explicitly so that exactly one option is checked. RadioButton2 is the option
    ''' that cmdSaveBon_Click books as Außer Haus (iAusserHaus = 1).
    ''' </summary>
    Public Sub RadioButton2_Click(sender As Object, e As EventArgs) Handles RadioButton2.Click
        RadioButton2.Checked = True
        RadioButton1.Checked = False
    End Sub

    ''' <summary>
    ''' Mirror of RadioButton2_Click, and it selects the Im Haus tax column.
    ''' </summary>
    Public Sub RadioButton1_Click(sender As Object, e As EventArgs) Handles RadioButton1.Click
        RadioButton2.Checked = False
        RadioButton1.Checked = True
    End Sub

    ''' <summary>
    ''' Only a numeric table number is passed on, and it is converted to the Integer parameter. The
    ''' Boolean result is not used here.
    ''' </summary>
    Public Sub cmdArtSearch_Click(sender As Object, e As EventArgs) Handles cmdArtSearch.Click
        If IsNumeric(txtTischNr.Text) = True Then
            LoadDataArtikel(txtTischNr.Text)
        End If
    End Sub

    ''' <summary>
    ''' False when the items could not be loaded; the error has been shown then.
    ''' </summary>
    Public Function LoadDataArtikel(intBonID As Integer) As Boolean
        ' Rebuilds lvSearch from scratch with one row per TBL_TEMP row whose tpBonID equals the
        ' argument. Callers pass the table number from txtTischNr.
        Try
            ' Clear removes both the items and the columns, so the columns are added again on
            ' every call.
            lvSearch.Clear()
            lvSearch.View = View.Details
            ' Zero-width columns are hidden but still carry the data that booking needs. Only the
            ' name, price and quantity are visible.
            lvSearch.Columns.Add("ID", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("Artikel", 200, HorizontalAlignment.Left)
            lvSearch.Columns.Add("Preis", 40, HorizontalAlignment.Left)
            lvSearch.Columns.Add("Menge", 20, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)
            lvSearch.Columns.Add("", 0, HorizontalAlignment.Left)

            Dim item As ListViewItem
            Dim objConn As OleDbConnection = GetConnection()
            ' Ordering by [ID] fixes the row order that the item inserts in cmdSaveBon_Click
            ' follow.
            Dim objCommand As New OleDbCommand("Select * FROM TBL_TEMP WHERE tpBonID = " & intBonID & " ORDER BY [ID]", objConn)
            objConn.Open()
            Dim objDataReader As OleDbDataReader = objCommand.ExecuteReader()
            While objDataReader.Read
                ' Index map read by cmdSaveBon_Click: item text 0 is the terminal ID, then 1 name,
                ' 2 price, 3 quantity, 4 PLU, 5 tax (Außer Haus), 6 tax (Im Haus), 7 mode, 8
                ' category, 9 Beilage, 10 Zutaten, 11 Zutaten text and 12 EAN.
                item = lvSearch.Items.Add(objDataReader("tpTerminalID").ToString)
                item.SubItems.Add(objDataReader("tpProdName").ToString)
                item.SubItems.Add(objDataReader("tpProdPrice").ToString)
                item.SubItems.Add(objDataReader("tpProdVol").ToString)
                item.SubItems.Add(objDataReader("tpPLU").ToString) '4
                item.SubItems.Add(objDataReader("tpProdTax").ToString)
                item.SubItems.Add(objDataReader("tpProdTax2").ToString) '6
                item.SubItems.Add(objDataReader("tpMode").ToString) '7
                item.SubItems.Add(objDataReader("tpCatID").ToString) '8
                item.SubItems.Add(objDataReader("tpBeilage").ToString)  '9
                item.SubItems.Add(objDataReader("tpZutaten").ToString)  '10
                item.SubItems.Add(objDataReader("tpZutatenText").ToString) '11
                item.SubItems.Add(objDataReader("tpEAN").ToString) '12
            End While
            objConn.Close()
        Catch ex As Exception
            ' Any error shows its message and returns False, which makes cmdSaveBon_Click stop
            ' before booking.
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Books the table as a bill in a fixed order. It reloads the items, reads the tax rates and
    ''' the table row, sums the items per tax rate, then writes the header, the item rows and any
    ''' discount rows. Each step that fails shows a message and stops, and the rows already written
    ''' remain.
    ''' </summary>
    Public Sub cmdSaveBon_Click(sender As Object, e As EventArgs) Handles cmdSaveBon.Click
        If Not IsNumeric(txtTischNr.Text) Then
            Exit Sub
        End If

        Dim blnDebug As Boolean = False
        Dim strTischNr As String = txtTischNr.Text
        ' The tip text is stored as typed, and only an empty box becomes "0".
        Dim TipMoney As String = txtTrinkgeld.Text
        If TipMoney = "" Then
            TipMoney = "0"
        End If
        ' Reloads lvSearch from TBL_TEMP, and every sum and insert below reads only lvSearch. If
        ' that fails, nothing is booked.
        If Not LoadDataArtikel(strTischNr) Then Exit Sub
        ' Rows 0 to 11 of rsTAX hold one TBL_TAX entry each: 0 is the ID, 1 the rate text, 2 the
        ' name and 3 the running gross amount for that rate. A thirteenth TBL_TAX row raises an
        ' index error, which the Catch below turns into a message and an exit.
        Dim rsTAX(11, 3) As String
        Dim BonSumme As Double = 0
        Dim tmpRechBetrag As Double
        Dim tmpItemTax As String
        Dim iAusserHaus As Integer = 0
        Dim tmpPrice As String = ""
        Dim tmpMWSt As String = ""
        Dim tmpMenge As String
        Dim tmpBonID As String

        ' Only RadioButton2 selects the Außer Haus tax column; otherwise the Im Haus column is
        ' used.
        If RadioButton2.Checked Then
            iAusserHaus = 1
        End If

        ' The implicit conversion needs numeric text in ComboBox2.
        Dim GastZahl As Integer = ComboBox2.Text
        ' A payment type must be selected for these casts. Its Value is booked as Cashmode and
        ' also goes to getBarMode.
        Dim Zahlart As String = CType(ComboBox1.SelectedItem, KeyValuePair(Of String, String)).Value.ToString
        Dim ZahlID As String = CType(ComboBox1.SelectedItem, KeyValuePair(Of String, String)).Key.ToString

        Dim tmpBonNr As String = setBonNr()
        ' An empty number means that no new number could be kept; nothing is booked then.
        If tmpBonNr = "" Then
            MessageBox.Show("Bonnummer konnte nicht gespeichert werden!")
            Exit Sub
        End If
        Dim sqlSelect As String = ""
        Dim tmpKundenText As String = ""

        Dim EbeneID As Integer = 0
        Dim KundenNr As Integer = 0
        Dim KundenRabatt As Double = 0
        Dim PersonalID As Integer = 0
        Dim TischKassenID As String = "0"
        Dim settMode As Integer = 0

        Dim tmpBeilage As String = ""
        Dim tmpCatID As String = ""
        Dim vZahlungsText As String = ""
        Dim tmpZutaten As String = ""
        Dim tmpPLU As String = ""
        Dim tmpMode As String = ""
        Dim tmpZutatenText As String = ""
        Dim tmpPluEAN As String = ""
        Dim tmpProdName As String = ""
        '
        Dim vBonTitel As String = ""
        Dim Barcode As String = ""

        Dim objConn As OleDbConnection = GetConnection()
        Dim objDataReader As OleDbDataReader
        Dim objCommand As OleDbCommand
        ' TaxStartFrom is the next free row in rsTAX, and rows past the last TBL_TAX entry stay
        ' Nothing.
        Dim TaxStartFrom As Integer = 0

        Try

            'load TAX
            objCommand = New OleDbCommand("SELECT ID, tax, bez From TBL_TAX ORDER BY ID", objConn)
            objConn.Open()
            objDataReader = objCommand.ExecuteReader()
            While objDataReader.Read
                ' IIf evaluates both branches and returns an Object, which is converted to String
                ' on assignment. A null ID or rate becomes "0" and a null name becomes "".
                rsTAX(TaxStartFrom, 0) = IIf(IsDBNull(objDataReader("ID")), "0", objDataReader("ID"))
                rsTAX(TaxStartFrom, 1) = IIf(IsDBNull(objDataReader("tax")), "0", objDataReader("tax"))
                rsTAX(TaxStartFrom, 2) = IIf(IsDBNull(objDataReader("bez")), "", objDataReader("bez"))
                ' Column 3 starts at "0" for every rate, because the item loop adds to it
                ' numerically.
                rsTAX(TaxStartFrom, 3) = "0"

                TaxStartFrom += 1

            End While
            objConn.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
            objConn.Close()
            Exit Sub
        End Try
        objCommand = Nothing
        objDataReader = Nothing


        Try
            ' OleDb binds parameters by position, so the order of AddWithValue must match the
            ' placeholder order. If several rows match, the last row read wins; if none matches,
            ' every value keeps its default of 0.
            objCommand = New OleDbCommand("SELECT settMode, EbeneID, KundenNr, KundenRabatt, PersonalID, KassenID FROM TBL_TISCHE WHERE TischNr = @TischNr AND KassenID = @KassenID", objConn)
            objCommand.Parameters.AddWithValue("@TischNr", CInt(strTischNr))
            objCommand.Parameters.AddWithValue("@KassenID", txtKassenID3.Text)
            objConn.Open()
            objDataReader = objCommand.ExecuteReader()
            While objDataReader.Read
                settMode = IIf(IsDBNull(objDataReader("settMode")), 0, objDataReader("settMode"))
                EbeneID = IIf(IsDBNull(objDataReader("EbeneID")), 0, objDataReader("EbeneID"))
                KundenNr = IIf(IsDBNull(objDataReader("KundenNr")), 0, objDataReader("KundenNr"))
                KundenRabatt = IIf(IsDBNull(objDataReader("KundenRabatt")), 0, objDataReader("KundenRabatt"))
                PersonalID = IIf(IsDBNull(objDataReader("PersonalID")), 0, objDataReader("PersonalID"))
                TischKassenID = IIf(IsDBNull(objDataReader("KassenID")), "0", objDataReader("KassenID"))
            End While
            objConn.Close()
        Catch ex As Exception
            MessageBox.Show(Err.Description)
            objConn.Close()
            Exit Sub
        End Try
        objCommand = Nothing
        objDataReader = Nothing


        ' BonTitleText derives the TischText of the header from the table number, level and mode.
        vBonTitel = BonTitleText(strTischNr, EbeneID, settMode)

        ' KundenNr is 0 when the table has no customer, and getKundeDetails receives that value as
        ' well.
        tmpKundenText = getKundeDetails(KundenNr)

        ' Sums price × quantity over every row except those with PLU DL, ZT or BL, which neither
        ' count toward BonSumme nor toward any tax rate.
        For x = 0 To lvSearch.Items.Count - 1
            ' wenn Vorspeise, Beilage, Zutaten dann nicht aufs Konto buchen sondern 0
            If lvSearch.Items(x).SubItems(4).Text = "DL" Then
                ' nichts
            Else
                If lvSearch.Items(x).SubItems(4).Text = "ZT" Or lvSearch.Items(x).SubItems(4).Text = "BL" Then
                    ' nichts
                Else
                    ' The price and quantity texts are converted to Double here, so both must be
                    ' numeric. For example, price 3.50 and quantity 2 give 7.00.
                    tmpRechBetrag = lvSearch.Items(x).SubItems(2).Text * lvSearch.Items(x).SubItems(3).Text
                    BonSumme += tmpRechBetrag


                    ' iAusserHaus is 1 only for Außer Haus, which takes the rate from
                    ' tpProdTax; Im Haus takes it from tpProdTax2.
                    If iAusserHaus = 1 Then
                        tmpItemTax = lvSearch.Items(x).SubItems(5).Text
                    Else
                        tmpItemTax = lvSearch.Items(x).SubItems(6).Text
                    End If

                    ' The match compares texts, so the rate in TBL_TEMP must be written exactly as
                    ' in TBL_TAX. Every rsTAX row with that rate text receives the amount.
                    For z = 0 To UBound(rsTAX, 1)
                        If rsTAX(z, 1) = tmpItemTax Then
                            ' VB adds the string and the Double numerically and stores the result
                            ' back as text. For example, "0" + 7 gives "7", and then "7" + 3.5
                            ' gives "10.5".
                            rsTAX(z, 3) = rsTAX(z, 3) + tmpRechBetrag

                        End If
                    Next z
                End If
            End If

        Next x

        Try
            ' Writes the bill header with Bezahlt "1" and the sum of all counted items. As with
            ' every statement here, the parameters are bound by position.
            objCommand = New OleDbCommand("INSERT INTO TBL_BESTELLUNGEN (Rechnungsnr, PersonalID, Datum, Artikel, Summe, Bezahlt, Gegeben, Cashmode, Zabschlag, Eingabe, Ausgabe, KundenID, BStorno, TischText, KundenRabatt, KundenText, Trinkgeld, EbeneID, TischID, TischMode, KassenID, Checkprotocol, GastMenge, CASHNr) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10, @param11, @param12, @param13, @param14, @param15, @param16, @param17, @param18, @param19, @param20, @param21, @param22, @param23, @param24)", objConn)
            objConn.Open()

            objCommand.Parameters.AddWithValue("@param1", tmpBonNr)
            ' The staff ID passed to ChangePersonalID comes from the table row together with that
            ' row's till ID, and the item and discount rows use the same call.
            objCommand.Parameters.AddWithValue("@param2", ChangePersonalID(PersonalID, TischKassenID))
            ' The date is stored as text in the fixed form dd.MM.yyyy HH:mm:ss, and so are the
            ' item dates.
            objCommand.Parameters.AddWithValue("@param3", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"))
            objCommand.Parameters.AddWithValue("@param4", " ")
            ' CStr formats the sum with the current culture's decimal separator.
            objCommand.Parameters.AddWithValue("@param5", CStr(BonSumme))
            objCommand.Parameters.AddWithValue("@param6", "1")
            objCommand.Parameters.AddWithValue("@param7", "0")
            objCommand.Parameters.AddWithValue("@param8", Zahlart)
            objCommand.Parameters.AddWithValue("@param9", "0")
            objCommand.Parameters.AddWithValue("@param10", "0")
            objCommand.Parameters.AddWithValue("@param11", "0")
            objCommand.Parameters.AddWithValue("@param12", CStr(KundenNr))
            objCommand.Parameters.AddWithValue("@param13", "0")
            objCommand.Parameters.AddWithValue("@param14", vBonTitel)
            objCommand.Parameters.AddWithValue("@param15", CStr(KundenRabatt))
            objCommand.Parameters.AddWithValue("@param16", tmpKundenText)
            objCommand.Parameters.AddWithValue("@param17", TipMoney)
            objCommand.Parameters.AddWithValue("@param18", CStr(EbeneID))
            objCommand.Parameters.AddWithValue("@param19", strTischNr)
            objCommand.Parameters.AddWithValue("@param20", CStr(settMode))
            objCommand.Parameters.AddWithValue("@param21", txtKassenID3.Text)
            ' Checkprotocol is StrCrypt of the current timestamp joined with the bill number,
            ' called with 30 and True just like the item and discount rows.
            objCommand.Parameters.AddWithValue("@param22", StrCrypt(DateTime.Now.ToString("ddMMyyyyHHmmss") & tmpBonNr, 30, True))  'Checkprotocol
            objCommand.Parameters.AddWithValue("@param23", CStr(GastZahl)) 'GastMengen
            ' CASHNr is derived from the payment type name by getBarMode.
            objCommand.Parameters.AddWithValue("@param24", getBarMode(Zahlart))

            objCommand.ExecuteNonQuery()
            objConn.Close()
            objCommand = Nothing
            LogWrite("Bon erstellen: " & tmpBonNr)
        Catch ex As Exception
            objConn.Close()
            objCommand = Nothing
            MessageBox.Show(ex.Message)
            Exit Sub
        End Try

        ' The item and discount rows reference the ID found for tmpBonNr, so they are written
        ' only after the header insert has succeeded.
        tmpBonID = returnBonID(tmpBonNr)
        ' Writes every lvSearch row, including the DL, ZT and BL rows that were left out of the
        ' sums.
        For x = 0 To lvSearch.Items.Count - 1

            tmpPLU = lvSearch.Items(x).SubItems(4).Text
            ' The product name is cut to 50 characters, and the checksum and the log use the cut
            ' name.
            tmpProdName = Strings.Left(lvSearch.Items(x).SubItems(1).Text, 50)
            If iAusserHaus = 1 Then
                tmpMWSt = lvSearch.Items(x).SubItems(5).Text
            Else
                tmpMWSt = lvSearch.Items(x).SubItems(6).Text
            End If
            If lvSearch.Items(x).SubItems(2).Text <> "" Then
                ' The price is stored with two decimals and group separators in the current
                ' culture; under an English culture, for example, 1234.5 becomes 1,234.50.
                tmpPrice = Format(CDbl(lvSearch.Items(x).SubItems(2).Text), "#,##0.00;")
            Else
                tmpPrice = "0"
            End If
            If lvSearch.Items(x).SubItems(3).Text <> "" Then
                tmpMenge = lvSearch.Items(x).SubItems(3).Text
            Else
                tmpMenge = "0"
            End If

            ' An empty mode or category becomes "0", while the optional text fields below fall
            ' back to "".
            If lvSearch.Items(x).SubItems(7).Text <> "" Then
                tmpMode = lvSearch.Items(x).SubItems(7).Text
            Else
                tmpMode = "0"
            End If
            If lvSearch.Items(x).SubItems(8).Text <> "" Then
                tmpCatID = lvSearch.Items(x).SubItems(8).Text
            Else
                tmpCatID = "0"
            End If
            If lvSearch.Items(x).SubItems(9).Text <> "" Then
                tmpBeilage = lvSearch.Items(x).SubItems(9).Text
            Else
                tmpBeilage = ""
            End If
            If lvSearch.Items(x).SubItems(10).Text <> "" Then
                tmpZutaten = lvSearch.Items(x).SubItems(10).Text
            Else
                tmpZutaten = ""
            End If
            If lvSearch.Items(x).SubItems(11).Text <> "" Then
                tmpZutatenText = lvSearch.Items(x).SubItems(11).Text
            Else
                tmpZutatenText = ""
            End If
            If lvSearch.Items(x).SubItems(12).Text <> "" Then
                tmpPluEAN = lvSearch.Items(x).SubItems(12).Text
            Else
                tmpPluEAN = ""
            End If

            Try
                ' The BonNr column receives the ID returned by returnBonID, not the bill number
                ' itself, and Storno, Leergut and StornoID start at "0".
                objCommand = New OleDbCommand("INSERT INTO TBL_VWAREN (PLU, KellnerID, ProdName, ProdPrice, ProdTax, ProdVol, [Date], BonNr, Storno, CatID, Leergut, Mode, KundenRabatt, vZutaten, vBeilage, KassenID, vZutatenText, Checkprotocol, StornoID, prodEAN) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10, @param11, @param12, @param13, @param14, @param15, @param16, @param17, @param18, @param19, @param20)", objConn)
                objConn.Open()

                objCommand.Parameters.AddWithValue("@param1", tmpPLU)
                objCommand.Parameters.AddWithValue("@param2", ChangePersonalID(PersonalID, TischKassenID))
                objCommand.Parameters.AddWithValue("@param3", tmpProdName)
                objCommand.Parameters.AddWithValue("@param4", tmpPrice)
                objCommand.Parameters.AddWithValue("@param5", tmpMWSt)
                objCommand.Parameters.AddWithValue("@param6", tmpMenge)
                objCommand.Parameters.AddWithValue("@param7", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"))
                objCommand.Parameters.AddWithValue("@param8", tmpBonID)
                objCommand.Parameters.AddWithValue("@param9", "0")
                objCommand.Parameters.AddWithValue("@param10", tmpCatID)
                objCommand.Parameters.AddWithValue("@param11", "0")
                objCommand.Parameters.AddWithValue("@param12", tmpMode)
                objCommand.Parameters.AddWithValue("@param13", CStr(KundenRabatt))
                objCommand.Parameters.AddWithValue("@param14", tmpZutaten)
                objCommand.Parameters.AddWithValue("@param15", tmpBeilage)
                objCommand.Parameters.AddWithValue("@param16", txtKassenID3.Text)
                objCommand.Parameters.AddWithValue("@param17", tmpZutatenText)
                ' The item checksum encodes the cut name followed by the price, reformatted from
                ' the text built above.
                objCommand.Parameters.AddWithValue("@param18", StrCrypt(Strings.Left(tmpProdName, 50) & Format(CDbl(tmpPrice), "#,##0.00;"), 30, True))  'Textprotocol
                objCommand.Parameters.AddWithValue("@param19", "0")
                objCommand.Parameters.AddWithValue("@param20", tmpPluEAN)

                objCommand.ExecuteNonQuery()
                objConn.Close()
                objCommand = Nothing
                ' The log line labels the quantity and the price together as Preis, for example "2
                ' x 3.50".
                LogWrite("Artikel verkaufen| Bon: " & tmpBonNr & " | " & Strings.Left(tmpProdName, 50) & " | Preis: " & tmpMenge & " x " & tmpPrice)
                ' A GSR item marks the TBL_GS row named by its EAN with status 1 and value equal
                ' to its price. Errors here are ignored, the connection is closed again and the item
                ' row is already written.
                If tmpPLU = "GSR" Then
                    Try
                        objCommand = New OleDbCommand("UPDATE TBL_GS SET GS_STATUS = 1, GS_WERT = GS_PRICE WHERE GS_NAME = @GSName", objConn)
                        objCommand.Parameters.AddWithValue("@GSName", tmpPluEAN)
                        objConn.Open()
                        objCommand.ExecuteNonQuery()
                        objConn.Close()

                    Catch ex As Exception
                        objConn.Close()
                    End Try
                End If
            Catch ex As Exception
                ' A failed item insert shows the error and stops, so the later items and all
                ' discount rows are not written.
                objConn.Close()
                objCommand = Nothing
                MessageBox.Show(ex.Message)
                Exit Sub
            End Try
        Next
        ' Only a positive customer discount adds rows.
        If KundenRabatt > 0 Then
            '----------
            ' prozentuale Rabatte auf Einzelwaren in der Bon anzeigen lassen.
            Dim rsRabattBetrag As Double = 0
            For x = 0 To UBound(rsTAX, 1)
                ' The share is the percentage of the rate's gross sum: 100 at a 10 % discount
                ' gives 10. Unfilled rsTAX rows read as 0 and are skipped.
                rsRabattBetrag = (rsTAX(x, 3) / 100) * KundenRabatt
                ' A rate must be numeric as well as have a non-zero share to get a discount row.
                If rsRabattBetrag <> 0 And IsNumeric(rsTAX(x, 1)) Then
                    Try
                        objCommand = New OleDbCommand("INSERT INTO TBL_VWAREN (PLU, KellnerID, ProdName, ProdPrice, ProdTax, ProdVol, [Date], BonNr, Storno, CatID, Leergut, Mode, KundenRabatt, vZutaten, vBeilage, KassenID, vZutatenText, Checkprotocol, StornoID, prodEAN) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10, @param11, @param12, @param13, @param14, @param15, @param16, @param17, @param18, @param19, @param20)", objConn)
                        objConn.Open()

                        objCommand.Parameters.AddWithValue("@param1", "KRT")
                        objCommand.Parameters.AddWithValue("@param2", ChangePersonalID(PersonalID, TischKassenID))
                        objCommand.Parameters.AddWithValue("@param3", "K-Rabatt " & KundenRabatt & "%")
                        ' rsRabattBetrag − 2 × rsRabattBetrag is the negated share, so a share of
                        ' 10 is stored as a price of −10 with quantity "1" at that tax rate.
                        objCommand.Parameters.AddWithValue("@param4", Format(rsRabattBetrag - (rsRabattBetrag * 2), "#,##0.00;"))
                        objCommand.Parameters.AddWithValue("@param5", rsTAX(x, 1))
                        objCommand.Parameters.AddWithValue("@param6", "1")
                        objCommand.Parameters.AddWithValue("@param7", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"))
                        objCommand.Parameters.AddWithValue("@param8", tmpBonID)
                        objCommand.Parameters.AddWithValue("@param9", "0")
                        objCommand.Parameters.AddWithValue("@param10", "0")
                        objCommand.Parameters.AddWithValue("@param11", "0")
                        objCommand.Parameters.AddWithValue("@param12", "0")
                        objCommand.Parameters.AddWithValue("@param13", "0")
                        objCommand.Parameters.AddWithValue("@param14", "")
                        objCommand.Parameters.AddWithValue("@param15", "")
                        objCommand.Parameters.AddWithValue("@param16", txtKassenID3.Text)
                        objCommand.Parameters.AddWithValue("@param17", "")
                        ' The checksum of the discount row encodes the positive amount, unlike the
                        ' negative price stored in ProdPrice.
                        objCommand.Parameters.AddWithValue("@param18", StrCrypt("K-Rabatt " & KundenRabatt & "%" & Format(rsRabattBetrag, "#,##0.00;"), 30, True))  'Textprotocol
                        objCommand.Parameters.AddWithValue("@param19", "0")
                        objCommand.Parameters.AddWithValue("@param20", "")


                        objCommand.ExecuteNonQuery()
                        objConn.Close()
                        objCommand = Nothing
                        LogWrite("K-Rabatt " & KundenRabatt & "% für Bon: " & tmpBonNr & "| Betrag: " & rsRabattBetrag)

                    Catch ex As Exception
                        objConn.Close()
                        objCommand = Nothing
                        ' A failed discount insert is shown and stops the remaining discount rows.
                        ' The header and item rows already written are kept.
                        MessageBox.Show(ex.Message)
                        Exit For
                    End Try
                End If
            Next
            '-----------

        End If

    End Sub

    ''' <summary>
    ''' Prints the document for the number in txtGSNr. A non-numeric copy count is reset to "0" in
    ''' the text box before LoadGSBon receives it.
    ''' </summary>
    Public Sub cmdGSprint_Click(sender As Object, e As EventArgs) Handles cmdGSprint.Click
        If txtGSNr.Text <> "" Then

            If IsNumeric(txtGSCopy.Text) = False Then
                txtGSCopy.Text = "0"
            End If
            LoadGSBon(txtGSNr.Text, CInt(txtGSCopy.Text))
        End If
    End Sub

    ''' <summary>
    ''' Reads two TSE entries from the settings file and shows each in a message box after StrCrypt
    ''' with 66 and False. The booking code calls StrCrypt with True instead.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim sendUser As String = StrCrypt(ModFunctions.INI_ReadValueFromSettFile("TSE", "TSE_TEST_USER", ""), 66, False)
        MsgBox(sendUser)

        Dim ntsePin As String = ModFunctions.StrCrypt(ModFunctions.INI_ReadValueFromSettFile("TSE", "TSE_TIME_PIN", ""), 66, False)
        MsgBox(ntsePin)
    End Sub

    ''' <summary>
    ''' Shows the result of getLastZNummer in a message box.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        MsgBox(ModFunctions.getLastZNummer)
    End Sub

End Class
