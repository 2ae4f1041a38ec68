' Prints a cancellation slip for a single ordered item on a receipt printer by building one
' ESC/POS command string and sending it raw through RawPrinterHelper. PrintStornoOrder first looks
' up the server assigned to the table in TBL_TISCHE. It then picks one of five printer profiles
' from the DRUCKER section of the settings file and reads the BON section's fonts, header and
' footer files, width and alignment. The slip is built in a fixed order: init, code table,
' optional logo, table title, date, server, heading, separator, item line, separator and cut. It
' is written in one WritePrinter call between the document and page start and end calls, and the
' printer handle is closed last.
Imports System.Drawing
Imports System.IO 'Benötigt für Dateizugriffe
Imports System.Text                        'Benötigt für Encoding
Partial Public Module modPrint

#Region "Funktionen"

    ''' <summary>
    ''' Drucken des Stornos einer Bestellung
    ''' </summary>
    ''' <param name="strTischNr"></param>
    ''' <param name="ArtikelName"></param>
    ''' <param name="ArtikelMenge"></param>
    ''' <param name="strPrinter"></param>
    Public Sub PrintStornoOrder(ByVal strTischNr As String, ByVal ArtikelName As String, ByVal ArtikelMenge As String, ByVal strPrinter As String)

        '-- enthält den Drucker
        Dim Printer As String = ""
        '-- Initialisierung des Druckers
        Dim InitCommand As String = ""
        '-- Papierschneider für beleg
        Dim CutCommand As String = ""
        '-- Kommando zum Setzen des Fonts
        Dim PrintFont As String = ""
        '-- Kommando zum Setzen des Titel-Fonts
        Dim TitleFont As String = ""
        '-- Kommando zum Linefeed (Zeilenvorschub)
        Dim Linefeed As String = ""
        '-- Breite des Kassenpapier
        Dim PaperWidth As Integer
        '-- Logo: vorne
        Dim LogoVorne As Integer
        ' Second parameter of the front logo command, emitted only when LogoVorne is above zero.
        Dim LogoModusVorne As Integer
        '-- Logo: unten
        Dim LogoUnten As Integer
        ' Bottom logo number and mode, read for each printer profile in the same way as the front
        ' logo.
        Dim LogoModusUnten As Integer

        ' Server number of the table; it stays 0 when the lookup finds no row, the column is null
        ' or the query throws.
        Dim iBedienerNr As Integer

        Dim strBedienerName As String = ""
        Dim iEbeneID As Integer = 0
        ' Register id, passed as text to setPersonalName when server names are enabled.
        Dim iKassenID As Integer = 1

        Dim strBonTitel As String = ""
        ' Fixed heading printed in the title font below the date and server lines.
        Dim strTitel As String = "Storno-Bestellung"

        ' Without a table number there is nothing to look up or print, so the routine returns
        ' before touching the database or the printer.
        If strTischNr = "" Then Exit Sub

        '-- Bon-Titel
        strBonTitel = BonTitleText(strTischNr, iEbeneID, 1)
        '-- Bediener des Tisches; ohne Eintrag 0
        Try
            Dim con As OleDb.OleDbConnection = DBHelper.GetConnection()
            Dim cmd As New OleDb.OleDbCommand("SELECT PersonalID FROM TBL_TISCHE WHERE TischNr = ?", con)
            ' The table number is converted with CDbl, so non-numeric text raises an exception
            ' that the empty Catch absorbs, leaving the server number at 0.
            cmd.Parameters.AddWithValue("@TischNr", CDbl(strTischNr))
            con.Open()
            Dim rs As OleDb.OleDbDataReader = cmd.ExecuteReader()
            Do While rs.Read()
                ' If several rows match, the last one read wins; a null PersonalID maps to 0.
                iBedienerNr = IIf(IsDBNull(rs("PersonalID")), 0, rs("PersonalID"))
            Loop
            con.Close()
        Catch ex As Exception
        End Try
        '-- Bedienername
        If INI_ReadValueFromSettFile("GLOBAL", "BedienerName", "") = "1" Then
            ' With the GLOBAL BedienerName flag set to "1", the server number is resolved to a
            ' name through setPersonalName.
            strBedienerName = setPersonalName(iBedienerNr, 1, 1, CStr(iKassenID))
        Else
            ' Any other flag value prints the bare number, so server 7 appears as "7" and a failed
            ' lookup as "0".
            strBedienerName = CStr(iBedienerNr)
        End If

        '-- aktuelle Printer
        Select Case INI_ReadValueFromSettFile("DRUCKER", strPrinter, "")
            ' The DRUCKER entry named by strPrinter selects the key set: "1" reads the BP keys,
            ' "2" the KP keys, "3" the TP keys, and "4" and "5" the KP keys with suffix 2 or 3;
            ' any other value leaves the printer name and commands empty and all numbers at 0.
            Case "1"

                Printer = INI_ReadValueFromSettFile("DRUCKER", "BonPrinter", "")
                InitCommand = INI_ReadValueFromSettFile("DRUCKER", "BPInitializes", "")
                CutCommand = INI_ReadValueFromSettFile("DRUCKER", "BPCutter", "")
                PrintFont = INI_ReadValueFromSettFile("DRUCKER", "BPFont", "")
                TitleFont = INI_ReadValueFromSettFile("DRUCKER", "BPTitleFont", "")
                Linefeed = INI_ReadValueFromSettFile("DRUCKER", "BPLinefeed", "")
                ' Numeric settings are converted to Integer on assignment, so these keys must hold
                ' numbers once this profile is chosen; the same holds for the other profiles.
                PaperWidth = INI_ReadValueFromSettFile("DRUCKER", "BPPaper", "")
                LogoVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoVorne", "")
                LogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusVorne", "")
                LogoUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoUnten", "")
                LogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "BPLogoModusUnten", "")

            Case "2"

                Printer = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter", "")
                InitCommand = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes", "")
                CutCommand = INI_ReadValueFromSettFile("DRUCKER", "KPCutter", "")
                PrintFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont", "")
                TitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont", "")
                Linefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed", "")
                PaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper", "")
                LogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne", "")
                LogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne", "")
                LogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten", "")
                LogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten", "")

            Case "3"

                Printer = INI_ReadValueFromSettFile("DRUCKER", "ThekePrinter", "")
                InitCommand = INI_ReadValueFromSettFile("DRUCKER", "TPInitializes", "")
                CutCommand = INI_ReadValueFromSettFile("DRUCKER", "TPCutter", "")
                PrintFont = INI_ReadValueFromSettFile("DRUCKER", "TPFont", "")
                TitleFont = INI_ReadValueFromSettFile("DRUCKER", "TPTitleFont", "")
                Linefeed = INI_ReadValueFromSettFile("DRUCKER", "TPLinefeed", "")
                PaperWidth = INI_ReadValueFromSettFile("DRUCKER", "TPPaper", "")
                LogoVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoVorne", "")
                LogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusVorne", "")
                LogoUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoUnten", "")
                LogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "TPLogoModusUnten", "")

            Case "4"

                Printer = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter2", "")
                InitCommand = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes2", "")
                CutCommand = INI_ReadValueFromSettFile("DRUCKER", "KPCutter2", "")
                PrintFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont2", "")
                TitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont2", "")
                Linefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed2", "")
                PaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper2", "")
                LogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne2", "")
                LogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne2", "")
                LogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten2", "")
                LogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten2", "")

            Case "5"

                Printer = INI_ReadValueFromSettFile("DRUCKER", "KuechenPrinter3", "")
                InitCommand = INI_ReadValueFromSettFile("DRUCKER", "KPInitializes3", "")
                CutCommand = INI_ReadValueFromSettFile("DRUCKER", "KPCutter3", "")
                PrintFont = INI_ReadValueFromSettFile("DRUCKER", "KPFont3", "")
                TitleFont = INI_ReadValueFromSettFile("DRUCKER", "KPTitleFont3", "")
                Linefeed = INI_ReadValueFromSettFile("DRUCKER", "KPLinefeed3", "")
                PaperWidth = INI_ReadValueFromSettFile("DRUCKER", "KPPaper3", "")
                LogoVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoVorne3", "")
                LogoModusVorne = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusVorne3", "")
                LogoUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoUnten3", "")
                LogoModusUnten = INI_ReadValueFromSettFile("DRUCKER", "KPLogoModusUnten3", "")

        End Select

        Dim iAnzahl As Integer
        ' Separator length is half the paper width plus four: PaperWidth 80 gives 44 characters,
        ' while an odd width such as 57 gives 32.5, which Integer assignment rounds to the even
        ' 32.
        iAnzahl = PaperWidth / 2 + 4

        ' Dashes separate the heading from the item line and close the item section; strLinie2 is
        ' built with the same length.
        Dim strLinie1 As String = New String("-", iAnzahl)
        Dim strLinie2 As String = New String("=", iAnzahl)

        Dim iBonHeaderFont As Integer = 0
        Dim iBonInhaltFont As Integer = 0
        Dim iBonFooterFont As Integer = 0

        '-- Inhalt des Kopfes / Fußes
        Dim strBonHeader As String = ""
        Dim strBonFooter As String = ""

        Dim iBonWidth As Integer = 0

        '-- Text-Ausrichtung
        Dim iBonHeaderPos As Integer = 0
        Dim iBonFooterPos As Integer = 0

        Dim iHeaderPosition As Integer
        Dim iFooterPosition As Integer

        '-- Codepage bzw. encoding setzen
        Dim encode As Encoding = Encoding.GetEncoding(1252)

        '-- Fonts
        iBonHeaderFont = INI_ReadValueFromSettFile("BON", "BonHeaderFont", "")
        ' Font values from BON are converted to Integer like the printer numbers, so these keys
        ' must hold numbers.
        iBonInhaltFont = INI_ReadValueFromSettFile("BON", "BonInhaltFont", "")
        iBonFooterFont = INI_ReadValueFromSettFile("BON", "BonFooterFont", "")
        '-- Inhalt des Kopfes / Fußes
        strBonHeader = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonHeaderFile", ""), encode)
        ' Header and footer texts are read as Windows-1252 from files named in BON, relative to
        ' the startup folder; a missing file raises an exception here, before the printer is
        ' opened.
        strBonFooter = System.IO.File.ReadAllText(Application.StartupPath & "\" & INI_ReadValueFromSettFile("BON", "BonFooterFile", ""), encode)
        '-- Breite Bon
        iBonWidth = INI_ReadValueFromSettFile("BON", "BonWidth", "")
        '-- Position des Bon-Textes (Kopf/Fuß)
        iBonHeaderPos = INI_ReadValueFromSettFile("BON", "BonHeaderPosition", "")
        ' Header and footer positions are raw setting values that the Select blocks below remap.
        iBonFooterPos = INI_ReadValueFromSettFile("BON", "BonFooterPosition", "")

        '-- Textzentrierung
        '-- Kopf
        Select Case iBonHeaderPos
            ' Setting values 1 and 2 swap places, 0 stays 0, and any other value keeps the Integer
            ' default 0; for example, BonHeaderPosition 1 yields 2.
            Case 0 : iHeaderPosition = 0
            Case 1 : iHeaderPosition = 2
            Case 2 : iHeaderPosition = 1
        End Select
        '-- Fuß
        Select Case iBonFooterPos
            ' Same mapping for the footer position.
            Case 0 : iFooterPosition = 0
            Case 1 : iFooterPosition = 2
            Case 2 : iFooterPosition = 1
        End Select

        '-- die eigentliche Druckvariable
        Dim prtBon As Long
        '-- Funktionsergebnis beim Öffnen der Druckverbindung
        Dim lngReturn As Long

        '-- Variablen für den Druck
        Dim dwRetval As Long
        Dim dwBytesWritten As Long

        Dim di As DOCINFO

        '-- Verbindung mit Drucker aufmachen
        lngReturn = RawPrinterHelper.OpenPrinter(Printer, prtBon, 0)

        ' OpenPrinter reports failure as 0, in which case no document is started, nothing is
        ' written and no handle needs closing.
        If lngReturn = 0 Then Exit Sub

        '-- drucken der ESC-Sequenzen
        di.pDocName = "AAAAAA"
        di.pOutputFile = Nothing
        di.pDataType = Nothing

        ' Document and page are started before writing and are ended in reverse order after the
        ' single write.
        dwRetval = RawPrinterHelper.StartDocPrinter(prtBon, 1, di)

        RawPrinterHelper.StartPagePrinter(prtBon)

        Dim PrintText As String

        '-- Initialisieren
        PrintText = ""
        ' The profile's init sequence comes first, so it is sent before the mode commands that
        ' follow.
        PrintText = PrintText & changeChar(InitCommand)
        '-- Codetabelle
        PrintText = PrintText & Chr(27) & "=" & Chr(1)
        '-- Logo vorne
        If LogoVorne > 0 Then
            ' FS p prints a stored logo, with LogoVorne as the image number and LogoModusVorne as
            ' the mode byte; it is emitted only for a positive logo number.
            PrintText = PrintText & Chr(28) & "p" & Chr(LogoVorne) & Chr(LogoModusVorne)
        End If
        '-- links ausgeben
        PrintText = PrintText & Chr(27) & "a" & Chr(0)
        '-- Tisch-Nr,in Grossbuchstaben
        PrintText = PrintText & Chr(27) & "!" & changeChar(TitleFont)
        ' Table title from BonTitleText, printed in the profile's title font set by the preceding
        ' ESC ! command.
        PrintText = PrintText & ConvertToZeichen(strBonTitel) & vbLf
        ' ESC ! 0 resets the print mode and ESC d 1 feeds one line, separating the title from the
        ' date block.
        PrintText = PrintText & Chr(27) & "!" & Chr(&H0)
        PrintText = PrintText & Chr(27) & "d" & Chr(1)
        '-- Datum/Uhrzeit + Bediener
        PrintText = PrintText & Chr(27) & "!" & changeChar(PrintFont)
        ' Date and time are taken at print time in the fixed dd.MM.yyyy HH:mm:ss pattern, followed
        ' by the profile's line feed sequence.
        PrintText = PrintText & ConvertToZeichen("Datum:") & " " & DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss") & changeChar(Linefeed)
        '-- links ausgeben
        PrintText = PrintText & Chr(27) & "a" & Chr(0)
        ' Label and server name are joined without a space.
        PrintText = PrintText & ConvertToZeichen("Bediener:") & ConvertToZeichen(strBedienerName) & changeChar(Linefeed)
        ' Normal mode and a one-line feed again close the date and server block.
        PrintText = PrintText & Chr(27) & "!" & Chr(&H0)
        PrintText = PrintText & Chr(27) & "d" & Chr(1)
        '-- links ausgeben
        PrintText = PrintText & Chr(27) & "a" & Chr(0)
        '-- Kopf-Text
        PrintText = PrintText & Chr(27) & "!" & changeChar(TitleFont)
        ' LTrim drops leading blanks of the heading before it is converted and printed in the
        ' title font.
        PrintText = PrintText & ConvertToZeichen(LTrim(strTitel)) & changeChar(Linefeed)
        '-- Normalschrift
        PrintText = PrintText & Chr(27) & "!" & Chr(&H0)
        '-- Trennlinie Menünüummer / Positionsnummer
        PrintText = PrintText & strLinie1 & changeChar(Linefeed)
        '-- links ausgeben
        PrintText = PrintText & Chr(27) & "a" & Chr(0)
        '-- alle Kommentare, Artikel und Storni aus der Bonierung
        PrintText = PrintText & Chr(27) & "!" & changeChar(PrintFont)
        ' With an empty article name, only the heading and the two separators are printed.
        If ArtikelName <> "" Then
            PrintText = PrintText & ConvertToZeichen("Storno") & changeChar(Linefeed)
            ' Quantity is right-aligned in four columns: "2" becomes "   2" and "12" becomes "
            ' 12", while longer values keep their last four characters; the article name is cut to
            ' 30 characters.
            PrintText = PrintText & Right("   " & ArtikelMenge, 4) & " x " & ConvertToZeichen(Left(ArtikelName, 30)) & changeChar(Linefeed)
        End If
        '-- Normalschrift
        PrintText = PrintText & Chr(27) & "!" & Chr(&H0)
        '-- Trennlinie Artikelname / Folge-Menüpunkt
        PrintText = PrintText & strLinie1 & changeChar(Linefeed)
        ' Feeds one line after the closing separator, after which the profile's cut command ends
        ' the slip.
        PrintText = PrintText & Chr(27) & "d" & Chr(1)
        ' '-- Schneiden
        PrintText = PrintText & changeChar(CutCommand)

        '-- als Byte-Array den Drucker ansprechen
        lngReturn = RawPrinterHelper.WritePrinter(prtBon, PrintText, Len(PrintText), dwBytesWritten)

        ' The whole slip went out in the single WritePrinter call above, with the string's
        ' character count as its length; page and document are now ended.
        lngReturn = RawPrinterHelper.EndPagePrinter(prtBon)
        lngReturn = RawPrinterHelper.EndDocPrinter(prtBon)

        ' The handle from OpenPrinter is released last, after the document has been ended.
        lngReturn = RawPrinterHelper.ClosePrinter(prtBon)

    End Sub

#End Region

End Module
