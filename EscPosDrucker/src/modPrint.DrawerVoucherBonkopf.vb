' Opens a cash drawer over a serial port, prints a voucher as raw ESC/POS on one of three
' configured receipt printers, and stores a receipt header row in the Bonkopf table. The two
' printing methods read their printer commands from the DRUCKER settings section. Each builds the
' full command stream as one string and sends it in a single write, so nothing reaches the device
' until the string is complete. saveBonkopf touches no printer state, and none of the three
' methods needs another to run first.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb

Partial Public Module modPrint
    ''' <summary>
    ''' Builds one ESC/POS string and sends it to the cash drawer over the serial port that
    ''' CashDrawComp names, e.g. COM4. WriteLine adds the port's NewLine after the command bytes.
    ''' Any failure, such as a missing or busy port, is swallowed, so callers get no signal.
    ''' </summary>
    Public Sub openDraw()

        ' The port name, printer init string and drawer command are all read fresh on each call,
        ' so changed settings apply on the next drawer open without a restart.
        Dim sPort2 As String = ""
        Dim sInit2 As String = ""
        Dim sCashDraw2 As String = ""
        Dim iPrinter2 As Integer = 0

        Try

            sPort2 = INI_ReadValueFromSettFile("DRUCKER", "CashDrawComp", "")
            sInit2 = INI_ReadValueFromSettFile("DRUCKER", "Initializes", "")
            sCashDraw2 = INI_ReadValueFromSettFile("DRUCKER", "CashDraw", "")

            Dim Text As String

            Text = ""


            ' Order matters: the printer init sequence goes first, then ESC = 1 selects the
            ' printer as the active peripheral, and only then is the drawer command sent. A drawer
            ' command sent before the device is selected could be ignored.
            Text &= ChangeChar(sInit2)
            Text += Chr(27) & "=" & Chr(1)

            Text &= ChangeChar(sCashDraw2)


            ' The Using block closes the port even when WriteLine throws. The exception then falls
            ' to the empty Catch.
            Using port As IO.Ports.SerialPort = My.Computer.Ports.OpenSerialPort(sPort2)
                port.WriteLine(Text)
            End Using

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Prints one voucher: an optional logo, the header text file, an optional copy banner, the
    ''' voucher number, its value, optional texts and validity dates, a barcode of BonCode, and the
    ''' print time, then a cut. Settings or header files that cannot be read throw out of this
    ''' method, because it has no Try block. BonNr is printed as text, while only BonCode feeds the
    ''' barcode.
    ''' </summary>
    Public Sub getGSBonPrint(ByVal BonNr As String, ByVal BonCode As String, ByVal sKundenText As String, ByVal zText As String, ByVal zVon As String, ByVal zBis As String, ByVal zPrice As String, ByVal sCopy As Integer)

        Dim sPrinter2 As String = ""
        Dim sInit2 As String = ""
        Dim sCut2 As String = ""
        Dim sCash2 As String = ""
        Dim sCashDraw2 As String = ""
        Dim Font2 As String = ""
        Dim TitleFont2 As String = ""
        Dim LineFeed2 As String = ""
        Dim iPrinter2 As Integer = 0
        Dim iPaper2 As Integer = 0
        Dim iLogoVorne2 As Integer
        Dim iLogoModusVorne2 As Integer
        Dim iLogoUnten2 As Integer
        Dim iLogoModusUnten As Integer
        Dim Position As Integer = 0
        Dim FooterPosition As Integer

        Dim vPaper As Integer = 0
        Dim ausgabe2 As String = ""

        Dim nSumMwSt As Double = 0

        Dim nSumNetto As String = ""
        Dim nSumBrutto As String = ""
        Dim i As Integer
        Dim sMwSt As String = ""
        Dim ssText As String = ""
        Dim nSumZahlung As Double = 0

        Dim sBonDruckSteuer As String = ""
        ' RechnungPrint chooses which printer's key set is read: 1 for the BP keys, 2 for KP and 3
        ' for TP. Any other value matches no Case, so every printer setting stays empty or zero,
        ' including the printer name passed to OpenPrinter.
        Dim FileRechnungPrint As String = INI_ReadValueFromSettFile("DRUCKER", "RechnungPrint", "")
        Select Case FileRechnungPrint
            Case "1"
                sPrinter2 = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                sInit2 = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                sCut2 = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                sCash2 = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort", "")
                sCashDraw2 = INI_ReadValueFromSettFile("DRUCKER", "BPCashDraw", "")
                Font2 = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                TitleFont2 = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                LineFeed2 = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                ' These keys land in Integer variables, so a value that is not a number fails the
                ' conversion here.
                iPaper2 = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                iLogoVorne2 = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                iLogoModusVorne2 = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                iLogoUnten2 = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")
            Case "2"
                sPrinter2 = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                sInit2 = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                sCut2 = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                sCash2 = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort2", "")
                sCashDraw2 = INI_ReadValueFromSettFile("DRUCKER", "KPCashDraw", "")
                Font2 = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                TitleFont2 = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                LineFeed2 = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                iPaper2 = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                iLogoVorne2 = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                iLogoModusVorne2 = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                iLogoUnten2 = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")
            Case "3"
                sPrinter2 = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                sInit2 = INI_ReadValueFromSettFile("DRUCKER", "TPInitializes", "")
                sCut2 = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                sCash2 = INI_ReadValueFromSettFile("DRUCKER", "CashDrawPort3", "")
                sCashDraw2 = INI_ReadValueFromSettFile("DRUCKER", "TPCashDraw", "")
                Font2 = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                TitleFont2 = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                LineFeed2 = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                iPaper2 = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                iLogoVorne2 = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                iLogoModusVorne2 = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                iLogoUnten2 = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                iLogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")
        End Select


        ' Separator length is half the paper setting plus four. The division yields a Double, and
        ' assigning it to Integer rounds half to even. For example, 80 gives 44, 58 gives 33, and
        ' 57 gives 28.5, which rounds to 28 for a width of 32.
        vPaper = (iPaper2 / 2) + 4

        Dim vLine As String = New String("-", vPaper)
        Dim vLine2 As String = New String("=", vPaper)
        Dim vLeerLine As String = New String(" ", 30)
        Dim Currency As String = INI_ReadValueFromSettFile("GLOBAL", "Currency", "")
        Dim smCurrency As String = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")

        Dim iKopfFont As Integer = 0
        Dim iInhaltFont As Integer = 0
        Dim iFooterFont As Integer = 0
        Dim sHeader As String = ""
        Dim sFooter As String = ""
        Dim iBonWidth As Integer = 0
        Dim iKopfPos As Integer = 0
        Dim iFooterPos As Integer = 0

        ' Windows code page 1252 is used to read the header and footer files, so their bytes are
        ' decoded as Western European text.
        Dim encoding As Encoding = Encoding.GetEncoding(1252)

        iKopfFont = INI_ReadValueFromSettFile("BON", "BonHeaderFont", "")
        iInhaltFont = INI_ReadValueFromSettFile("BON", "BonInhaltFont", "")
        iFooterFont = INI_ReadValueFromSettFile("BON", "BonFooterFont", "")
        ' Both files are resolved against the application folder. A missing file or empty key
        ' makes ReadAllText throw before any printer is opened.
        sHeader = IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), encoding)
        sFooter = IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), encoding)
        iBonWidth = INI_ReadValueFromSettFile("BON", "BonWidth", "")

        iKopfPos = INI_ReadValueFromSettFile("BON", "BonHeaderPosition", "")
        iFooterPos = INI_ReadValueFromSettFile("BON", "BonFooterPosition", "")

        ' Maps the header position setting to the ESC a justification byte: setting 1 becomes 2
        ' (right), and setting 2 becomes 1 (centre). 0, or any unlisted value, leaves Position at
        ' 0 (left). The footer setting below is mapped the same way.
        Select Case iKopfPos
            Case 0
                Position = 0
            Case 1
                Position = 2
            Case 2
                Position = 1
        End Select

        Select Case iFooterPos
            Case 0
                FooterPosition = 0
            Case 1
                FooterPosition = 2
            Case 2
                FooterPosition = 1
        End Select

        Dim hprinter As Long
        Dim lWritten As Long
        Dim lPrint As Long
        Dim lDocument As Long
        Dim printDocInfo As DOCINFO

        ' A nonzero result means the printer handle was obtained. Otherwise nothing is printed and
        ' the method returns silently.
        lPrint = RawPrinterHelper.OpenPrinter(sPrinter2, hprinter, 0)
        If lPrint <> 0 Then

            printDocInfo.pDocName = "AAAAAA"
            printDocInfo.pOutputFile = Nothing
            printDocInfo.pDataType = Nothing
            lDocument = RawPrinterHelper.StartDocPrinter(hprinter, 1, printDocInfo)
            RawPrinterHelper.StartPagePrinter(hprinter)

            Dim Text As String

            Text = ""


            Text &= ChangeChar(sInit2)
            Text += Chr(27) & "=" & Chr(1)

            ' FS p prints a logo stored in the printer, using the configured image number and mode
            ' byte. A value of 0 or less skips it.
            If iLogoVorne2 > 0 Then
                Text += ChrW(28) & Chr(112) & Chr(iLogoVorne2) & Chr(iLogoModusVorne2)
            End If

            Text += Chr(27) & "a" & Chr(Position)
            ' ESC ! sets the print mode byte from BonHeaderFont for the header only. The next ESC
            ' ! 0 resets it so the header style does not leak into the body.
            Text += Chr(27) & "!" & Chr(iKopfFont)

            Text = Text & ConvertToZeichen(LTrim(sHeader)) & ChangeChar(LineFeed2)

            Text += Chr(27) & "!" & Chr(0)

            ' When sCopy is 1, a centred, double-width KOPIE banner with a line of feed on each
            ' side marks a reprint.
            If sCopy = 1 Then
                Text += Chr(27) & "a" & Chr(1)
                Text += Chr(27) & "d" & Chr(1)
                Text += Chr(27) & "!" & Chr(0)
                Text += Chr(27) & "!" & Chr(32)
                Text = Text & " *** KOPIE *** " & ChangeChar(LineFeed2)
                Text += Chr(27) & "d" & Chr(1)
                Text += Chr(27) & "!" & Chr(0)
            End If

            ' Left-aligned, double-width voucher number, followed by a plain separator of vPaper
            ' dashes.
            Text += Chr(27) & "a" & Chr(0)
            Text += Chr(27) & "!" & Chr(32)
            Text += Chr(27) & "d" & Chr(1)


            Text = Text & " Gutschein: " & BonNr & ChangeChar(LineFeed2)
            Text += Chr(27) & "!" & Chr(0)

            Text = Text & vLine & ChangeChar(LineFeed2)
            Text += Chr(27) & "a" & Chr(0)
            Text += Chr(27) & "!" & Chr(iInhaltFont)

            ' The value is centred and double width. CDbl throws on a zPrice that is not numeric,
            ' and Format uses the current culture's separators.
            Text += Chr(27) & "a" & Chr(1)
            Text += Chr(27) & "d" & Chr(1)
            Text += Chr(27) & "!" & Chr(0)
            Text += Chr(27) & "!" & Chr(32)
            Text = Text & " Wert: " & Format(CDbl(zPrice), "#,##0.00;") & " " & ConvertToZeichen(smCurrency) & ChangeChar(LineFeed2)

            Text += Chr(27) & "d" & Chr(1)

            Text += Chr(27) & "!" & Chr(0)

            ' Each optional block is printed only when its text is non-empty and is framed by
            ' separator lines. A customer text, for instance, sits between a dashed and a double
            ' line.
            If Not zText = "" Then
                Text = Text & vLine2 & ChangeChar(LineFeed2)

                Text = Text & ConvertToZeichen(zText) & ChangeChar(LineFeed2)
                Text += Chr(27) & "!" & Chr(0)

                Text = Text & vLine2 & ChangeChar(LineFeed2)
            End If

            If Not sKundenText = "" Then
                Text = Text & vLine & ChangeChar(LineFeed2)
                Text = Text & ConvertToZeichen(sKundenText) & ChangeChar(LineFeed2)
                Text += Chr(27) & "!" & Chr(0)
                Text = Text & vLine2 & ChangeChar(LineFeed2)
            End If

            ' The validity line appears when either date is set, and the parts join on one line.
            ' With only zBis set, the line reads " bis " followed by the date.
            If Not zVon = "" Or Not zBis = "" Then
                Text = Text & ConvertToZeichen("Gutschein gültig:") & ChangeChar(LineFeed2)
                If Not zVon = "" Then Text += (ConvertToZeichen(" von " & zVon))
                If Not zBis = "" Then Text += (ConvertToZeichen(" bis " & zBis))
                Text &= ChangeChar(LineFeed2)

                Text += Chr(27) & "!" & Chr(0)
                Text = Text & vLine2 & ChangeChar(LineFeed2)
            End If

            Text += Chr(27) & "d" & Chr(1)
            Text += Chr(27) & "d" & Chr(1)
            Text = Text & vLine & ChangeChar(LineFeed2)
            Text += Chr(27) & "a" & Chr(1)

            ' GS h, GS f, GS w and GS H set barcode height, text font, module width and text below
            ' the bars. GS k with m=2 then prints an EAN-13 barcode of BonCode, whose NUL byte
            ' ends the data. Characters that do not fit that symbology can stop the barcode from
            ' printing.
            Text += Chr(29) & Chr(104) & Chr(120)
            Text += Chr(29) & Chr(102) & Chr(0)
            Text += Chr(29) & Chr(119) & Chr(3)
            Text += Chr(29) & Chr(72) & Chr(2)
            Text += Chr(29) & Chr(107) & Chr(2)
            Text = Text & BonCode & Chr(0)

            Text += Chr(27) & "!" & Chr(0)
            Text += Chr(27) & "d" & Chr(1)
            Text += Chr(27) & "d" & Chr(2)
            ' The printed date is the local clock time when the string is built, not a value
            ' passed in.
            Text = Text & ConvertToZeichen("Datum") & " " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & ChangeChar(LineFeed2)

            ' The two lines of feed before the cutter command move the last printed line past the
            ' blade before the cut.
            Text += Chr(27) & "d" & Chr(2)
            Text &= ChangeChar(sCut2)

            ' The whole voucher goes to the spooler in one WritePrinter call. The page, document
            ' and handle are then closed in the order they were opened.
            lPrint = RawPrinterHelper.WritePrinter(hprinter, Text, Len(Text), lWritten)
            lPrint = RawPrinterHelper.EndPagePrinter(hprinter)
            lPrint = RawPrinterHelper.EndDocPrinter(hprinter)
            lPrint = RawPrinterHelper.ClosePrinter(hprinter)

        End If


    End Sub
    ''' <summary>
    ''' Inserts one receipt header row. Any exception, including a failed connection or insert,
    ''' closes the connection and reaches the caller, which so learns that the row is missing.
    ''' </summary>
    Public Sub saveBonkopf(ByVal Z_KASSE_ID As String, ByVal Z_ERSTELLUNG As String, ByVal Z_NR As Long, ByVal BON_ID As String, ByVal BON_NR As Long, ByVal BON_TYP As String, ByVal BON_NAME As String, ByVal TERMINAL_ID As String, ByVal BON_STORNO As String, ByVal BON_START As String, ByVal BON_ENDE As String, ByVal BEDIENER_ID As String, ByVal BEDIENER_NAME As String, ByVal UMS_BRUTTO As Double, ByVal KUNDE_NAME As String, ByVal KUNDE_ID As String, ByVal KUNDE_TYP As String, ByVal KUNDE_STRASSE As String, ByVal KUNDE_PLZ As String, ByVal KUNDE_ORT As String, ByVal KUNDE_LAND As String, ByVal KUNDE_USTID As String, ByVal BON_NOTIZ As String)

        ' The connection comes from DBHelper.GetConnection and is opened only after the command is
        ' built, so the Catch must close it on every failure path.
        Dim cn As OleDb.OleDbConnection = DBHelper.GetConnection

        Try

            ' OleDb binds parameters by position, not by name. The AddWithValue calls below must
            ' stay in the same order as the column list, or values land in the wrong columns.
            Dim cmd1 As OleDbCommand = New OleDbCommand("INSERT INTO Bonkopf (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID, BON_NR, BON_TYP, BON_NAME, TERMINAL_ID, BON_STORNO, BON_START, BON_ENDE, BEDIENER_ID, BEDIENER_NAME, UMS_BRUTTO, KUNDE_NAME, KUNDE_ID, KUNDE_TYP, KUNDE_STRASSE, KUNDE_PLZ, KUNDE_ORT, KUNDE_LAND, KUNDE_USTID, BON_NOTIZ) VALUES (@param1, @param2, @param3, @param4, @param5, @param6, @param7, @param8, @param9, @param10, @param11, @param12, @param13, @param14, @param15, @param16, @param17, @param18, @param19, @param20, @param21, @param22, @param23)", cn)
            cn.Open()
            ' String arguments that are Nothing are stored as empty strings, except KUNDE_ID,
            ' which becomes "0". For Long and Double arguments IsNothing is never true, so Z_NR,
            ' BON_NR and UMS_BRUTTO are always passed as given.
            cmd1.Parameters.AddWithValue("@param1", IIf(IsNothing(Z_KASSE_ID), "", Z_KASSE_ID))
            cmd1.Parameters.AddWithValue("@param2", IIf(IsNothing(Z_ERSTELLUNG), "", Z_ERSTELLUNG))
            cmd1.Parameters.AddWithValue("@param3", IIf(IsNothing(Z_NR), 0, Z_NR))
            cmd1.Parameters.AddWithValue("@param4", IIf(IsNothing(BON_ID), "", BON_ID))
            cmd1.Parameters.AddWithValue("@param5", IIf(IsNothing(BON_NR), 0, BON_NR))
            cmd1.Parameters.AddWithValue("@param6", IIf(IsNothing(BON_TYP), "", BON_TYP))
            cmd1.Parameters.AddWithValue("@param7", IIf(IsNothing(BON_NAME), "", BON_NAME))
            cmd1.Parameters.AddWithValue("@param8", IIf(IsNothing(TERMINAL_ID), "", TERMINAL_ID))
            cmd1.Parameters.AddWithValue("@param9", IIf(IsNothing(BON_STORNO), "", BON_STORNO))
            cmd1.Parameters.AddWithValue("@param10", IIf(IsNothing(BON_START), "", BON_START))
            cmd1.Parameters.AddWithValue("@param11", IIf(IsNothing(BON_ENDE), "", BON_ENDE))
            cmd1.Parameters.AddWithValue("@param12", IIf(IsNothing(BEDIENER_ID), "", BEDIENER_ID))
            cmd1.Parameters.AddWithValue("@param13", IIf(IsNothing(BEDIENER_NAME), "", BEDIENER_NAME))
            cmd1.Parameters.AddWithValue("@param14", IIf(IsNothing(UMS_BRUTTO), 0, UMS_BRUTTO))
            cmd1.Parameters.AddWithValue("@param15", IIf(IsNothing(KUNDE_NAME), "", KUNDE_NAME))
            cmd1.Parameters.AddWithValue("@param16", IIf(IsNothing(KUNDE_ID), "0", KUNDE_ID))
            cmd1.Parameters.AddWithValue("@param17", IIf(IsNothing(KUNDE_TYP), "", KUNDE_TYP))
            cmd1.Parameters.AddWithValue("@param18", IIf(IsNothing(KUNDE_STRASSE), "", KUNDE_STRASSE))
            cmd1.Parameters.AddWithValue("@param19", IIf(IsNothing(KUNDE_PLZ), "", KUNDE_PLZ))
            cmd1.Parameters.AddWithValue("@param20", IIf(IsNothing(KUNDE_ORT), "", KUNDE_ORT))
            cmd1.Parameters.AddWithValue("@param21", IIf(IsNothing(KUNDE_LAND), "", KUNDE_LAND))
            cmd1.Parameters.AddWithValue("@param22", IIf(IsNothing(KUNDE_USTID), "", KUNDE_USTID))
            cmd1.Parameters.AddWithValue("@param23", IIf(IsNothing(BON_NOTIZ), "", BON_NOTIZ))
            cmd1.ExecuteNonQuery()

            cn.Close()
            cmd1.Dispose()
        Catch ex As Exception
            cn.Close()
            ' Throw with no argument rethrows the same exception with its original stack trace
            ' after the connection is closed.
            Throw
        End Try


    End Sub
End Module
