''' <summary>
''' The rules that the jobs rest on: the settings file, the scrambler, the staff ID, the receipt
''' number and the Z number.
''' </summary>
Public Class RuleTests
    Public Sub New()
        ' Several tests write settings and rows, so each one starts from the shipped config.ini
        ' and fresh databases.
        Till.Reset()
    End Sub

    <Fact>
    Public Sub StrCryptGivesThreeDigitsACharacterAndDecryptsBack()
        Dim strCrypted As String = ModFunctions.StrCrypt("Grüße 12", 30, True)
        ' Eight characters give 24 digits. ü and ß survive because each code stays within 0-255.
        Assert.Matches("^[0-9]{24}$", strCrypted)
        Assert.Equal("Grüße 12", ModFunctions.StrCrypt(strCrypted, 30, False))
        Assert.Equal("065066", ModFunctions.CheckCrypt("AB", True))
    End Sub

    <Fact>
    Public Sub UserButtonShowsTheTestUserAndTimeAdminPin()
        ' The settings store the TSE user and time PIN as StrCrypt digits under key 66, not key
        ' 30.
        Assert.Equal("kasse-test", ModFunctions.StrCrypt(ModFunctions.INI_ReadValueFromSettFile("TSE", "TSE_TEST_USER", ""), 66, False))
        Assert.Equal("12345", ModFunctions.StrCrypt(ModFunctions.INI_ReadValueFromSettFile("TSE", "TSE_TIME_PIN", ""), 66, False))
    End Sub

    <Fact>
    Public Sub ChangePersonalIDDropsTheTillPrefix()
        ' With prefix "12", Len("12") + 1 = 3 digits are dropped, so 1280045 gives "0045". 128 is
        ' no longer than three digits and comes back as it is.
        Assert.Equal("0045", ModFunctions.ChangePersonalID(1280045, "12"))
        Assert.Equal("128", ModFunctions.ChangePersonalID(128, "12"))
    End Sub

    <Fact>
    Public Sub SettingsFileReadsWritesAndMatchesIgnoringCase()
        ' A missing key and a missing section both return the default; section and key names match
        ' in any case.
        Assert.Equal("nichts", ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "Fehlt", "nichts"))
        Assert.Equal("nichts", ModFunctions.INI_ReadValueFromSettFile("FEHLT", "Bonnummer", "nichts"))
        Assert.Equal("EUR", ModFunctions.INI_ReadValueFromSettFile("global", "SMCURRENCY", ""))
        Assert.True(ModFunctions.INI_WriteValueToSettFile("GLOBAL", "Bonnummer", "41"))
        Assert.True(ModFunctions.INI_WriteValueToSettFile("NEU", "Schluessel", "Wert"))
        Assert.Equal("41", ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "Bonnummer", ""))
        Assert.Equal("Wert", ModFunctions.INI_ReadValueFromSettFile("neu", "SCHLUESSEL", ""))
        Assert.Equal("EUR", ModFunctions.INI_ReadValueFromSettFile("GLOBAL", "smCurrency", ""))
    End Sub

    <Fact>
    Public Sub SetBonNrCountsOnAndKeepsTheWidth()
        ' With tbl_BonNr empty and no receipts, setMaxBonNr's "00000" plus one gives "00001".
        Assert.Equal("00001", ModFunctions.setBonNr())
        Till.Exec("UPDATE tbl_BonNr SET BonNr = '99999'")
        ' 99999 + 1 has more digits than the old number, so no zeros are added and "100000" is
        ' stored as the one row.
        Assert.Equal("100000", ModFunctions.setBonNr())
        Assert.Equal("100000", Till.Rows("SELECT BonNr FROM tbl_BonNr", "BonNr").Single())
        ' With no number kept, counting starts again; a number that cannot be kept is not given out.
        Till.Exec("DELETE FROM tbl_BonNr")
        Assert.Equal("00001", ModFunctions.setBonNr())
        Till.Exec("CREATE TRIGGER gesperrt BEFORE UPDATE ON tbl_BonNr BEGIN SELECT RAISE(ABORT, 'gesperrt'); END")
        ' The trigger makes the UPDATE fail, so setBonNr gives out "" rather than a number it
        ' could not keep.
        Assert.Equal("", ModFunctions.setBonNr())
    End Sub

    <Fact>
    Public Sub ABonLineWithoutQuantityCountsNone()
        ' An empty quantity counts as 0, so 12.50 × 0 prints 0.00 and the quantity column stays
        ' blank before "x".
        Assert.Equal(" x  Schnitzel                     0.00", ModFunctions.GetBonFormule(New ListViewItem({"1", "100", "Schnitzel", "", "12.50", "19"})))
    End Sub

    ''' <summary>
    ''' The saves of the receipt's TSE records pass a failed insert on to their caller (this
    ''' database has none of their tables).
    ''' </summary>
    <Fact>
    Public Sub TseRecordSavesPassAFailureOn()
        ' These saves throw to their caller, unlike the ModFunctions lookups that return a
        ' fallback.
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveBonkopf("1", "", 1, "1", 1, "", "", "", "", "", "", "", "", 1, "", "", "", "", "", "", "", "", ""))
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveBonpos("1", "", 1, "1", "1", "", "", "", "", "", "", "", 0, "", "", "", "", 1, 1, "", 1, 1, 1, 1, 1))
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveBonkopf_USt("1", "", 1, "1", 1, 1, 1, 1))
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveBonpos_USt("1", "", 1, "1", "1", 1, 1, 1, 1))
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveBonkopf_Zahlarten("1", "", 1, 1, "Bar", "Bar", "EUR", 1, 1))
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveBonpos_Preisfindung("1", "", 1, "1", "1", "", 1, 1, 1, 1))
        Assert.ThrowsAny(Of Exception)(Sub() modPrint.saveTSE_Transaktionen("1", "", 1, "1", 1, 1, "", "", "", 1, "", "", ""))
    End Sub

    <Fact>
    Public Sub ZNrIsTheHighestZNumberPlusOne()
        Assert.Equal("1", ModFunctions.getLastZNummer())
        ' Nr is text; CDbl makes "10" outrank "9", so the next Z number is 11 rather than 10.
        Till.Exec("INSERT INTO tbl_zabschlag (Nr) VALUES ('9'), ('10')")
        Assert.Equal("11", ModFunctions.getLastZNummer())
    End Sub
End Class
