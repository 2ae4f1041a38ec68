' Shared helpers for a receipt-printing program: settings in data\config.ini are read and written
' through the Win32 profile-string API, text is mapped to printer character codes and laid out
' into receipt lines, and most remaining functions run one OleDb query on a connection from
' DBHelper.GetConnection, keep the value of the last row read and fall back to a fixed default
' when no row matches or an exception occurs. The module fields are initialized in declaration
' order, so the settings path exists before the special-character lists are read from it, and
' those lists then stay fixed for the rest of the run. Receipt numbers come from setBonNr, which
' reads the stored counter or, without one, the highest invoice number via setMaxBonNr, increments
' it and writes it back. LogWrite stores each log entry with a check value produced by StrCrypt,
' whose output CheckCrypt turns into three-digit decimal groups.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices

Public Module ModFunctions
    ''' <summary>
    ''' The ANSI entry point writes the value into the space-filled string passed as
    ''' lpReturnedString and returns how many characters it copied, without the terminating null;
    ''' the readers below rely on that count to cut the buffer.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Returns nonzero on success and zero on failure; the writers below turn that into a Boolean.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Settings file used by the two SettFile helpers; it has to be initialized before UMLAUTE and
    ''' ASCII, which read from it during module initialization.
    ''' </summary>
    Dim INIPfadSettings As String = Application.StartupPath & "\data\config.ini"
    ''' <summary>
    ''' License file read by NumberAndroidDevices; when it does not exist, that function returns 0.
    ''' </summary>
    Dim strLizFile As String = Application.StartupPath & "\data\blitzsuite.liz"
    ''' <summary>
    ''' Read once when the module is initialized, so later edits to BON/Sondernzeichen or
    ''' BON/SZCharcode take effect only after a restart; both keys default to empty, which leaves
    ''' ConvertToZeichen with nothing to replace.
    ''' </summary>
    Dim UMLAUTE As String = INI_ReadValueFromSettFile("BON", "Sondernzeichen", "")
    Dim ASCII As String = INI_ReadValueFromSettFile("BON", "SZCharcode", "")
    ''' <summary>
    ''' Reads a key from config.ini into a 1024-character buffer and returns only the copied part; a
    ''' missing key or section yields strDefault, and a longer value comes back cut to fit the
    ''' buffer.
    ''' </summary>
    Public Function INI_ReadValueFromSettFile(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        Dim strTemp As String = Space(1024)
        Dim Tmp As Int32 = GetPrivateProfileString(strSection, strKey, strDefault, strTemp, strTemp.Length, INIPfadSettings)
        Return strTemp.Substring(0, Tmp)
    End Function

    ''' <summary>
    ''' Writes or replaces a key in config.ini, creating the section if needed; the API's nonzero
    ''' result converts to True and zero to False.
    ''' </summary>
    Public Function INI_WriteValueToSettFile(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String) As Boolean
        Dim Tmp As Int32 = WritePrivateProfileString(strSection, strKey, strValue, INIPfadSettings)
        Return (Tmp)
    End Function


    ''' <summary>
    ''' Same as INI_ReadValueFromSettFile but for strFile; that should be a full path, because the
    ''' API looks for a bare file name in the Windows folder rather than the startup folder.
    ''' </summary>
    Public Function INI_ReadValueFromFile(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String, ByVal strFile As String) As String
        Dim strTemp As String = Space(1024)
        Dim Tmp As Int32 = GetPrivateProfileString(strSection, strKey, strDefault, strTemp, strTemp.Length, strFile)
        Return strTemp.Substring(0, Tmp)
    End Function

    ''' <summary>
    ''' Same as INI_WriteValueToSettFile, but for the file given in strFile.
    ''' </summary>
    Public Function INI_WriteValueToFile(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, ByVal strFile As String) As Boolean
        Dim Tmp As Int32 = WritePrivateProfileString(strSection, strKey, strValue, strFile)
        Return (Tmp)
    End Function

    ''' <summary>
    ''' Reversible scrambling of a string with a numeric key. Encryption turns each character into
    ''' its code, runs four XOR passes in which every code is mixed with one or two neighbours and a
    ''' key multiple of a neighbour, then CheckCrypt writes each result as three decimal digits, so
    ''' the output is three times as long as the input. Decryption first turns those digit groups
    ''' back into characters and undoes the four passes in reverse. Strings shorter than two
    ''' characters pass the mixing loops unchanged.
    ''' </summary>
    Public Function StrCrypt(ByVal sStr As String, ByVal key As Long, ByVal Encrypt As Boolean) As String
        'Passwort (key) bestehend aus Ziffern
        Dim StrCryptReturn As String
        Dim i As Long
        Dim p As Long
        Dim k1 As Long
        Dim k2 As Long
        Dim k3 As Long
        Dim k4 As Long
        Dim Temp() As Long
        ' Decryption must undo the digit encoding before p is taken, because the mixing works on
        ' the scrambled characters, a third of the encoded length.
        If Encrypt = False Then
            sStr = CheckCrypt(sStr, False)
        End If

        ' p counts characters of the text to be mixed; Temp is used 1-based like Mid, so its
        ' element 0 stays unused.
        p = Len(sStr)
        StrCryptReturn = Space(p)
        ReDim Temp(p)
        ' Each sub-key is the key reduced modulo a different prime plus a small offset, so even
        ' key 0 gives nonzero multipliers; for key 30, as used by LogWrite, they are 41, 37, 35
        ' and 33.
        k1 = 11 + (key Mod 233)
        k2 = 7 + (key Mod 239)
        k3 = 5 + (key Mod 241)
        k4 = 3 + (key Mod 251)

        ' Asc gives codes from the current ANSI code page and Chr maps them back through the same
        ' code page, so encrypting and decrypting need the same code page.
        For i = 1 To p
            Temp(i) = Asc(Mid(sStr, i, 1))
        Next i

        If Encrypt Then
            For i = 2 To p
                ' Multiplication and Mod bind tighter than Xor, so this is Temp(i) Xor Temp(i-1)
                ' Xor ((k1 * Temp(i-1)) Mod 256), which stays within 0 to 255 for codes in that
                ' range. Each step uses the already changed left neighbour, chaining every change
                ' forward through the string.
                Temp(i) = Temp(i) Xor Temp(i - 1) Xor (k1 * Temp(i - 1)) Mod 256
            Next i

            ' The second pass runs right to left, so a change at any position also spreads to
            ' every earlier position.
            For i = p - 1 To 1 Step -1
                Temp(i) = Temp(i) Xor Temp(i + 1) Xor (k2 * Temp(i + 1)) Mod 256
            Next i

            ' The third and fourth passes repeat the forward and backward chaining with neighbours
            ' two places away, using k3 and k4.
            For i = 3 To p
                Temp(i) = Temp(i) Xor Temp(i - 2) Xor (k3 * Temp(i - 1)) Mod 256
            Next i

            For i = p - 2 To 1 Step -1
                Temp(i) = Temp(i) Xor Temp(i + 2) Xor (k4 * Temp(i + 1)) Mod 256
            Next i

            ' Mid$ assignment replaces characters in place in the space-filled result, which has
            ' exactly p characters.
            For i = 1 To p
                Mid$(StrCryptReturn, i, 1) = Chr(Temp(i))
            Next i

            ' The scrambled characters may be unprintable, so they are stored as three-digit
            ' decimal codes instead; a character with code 7 becomes "007".
            Return CheckCrypt(StrCryptReturn, True)
        Else
            ' Passes are undone in reverse order and reverse direction: going left to right here,
            ' each element is restored while its neighbours to the right still hold the scrambled
            ' values that were used when it was changed, so XOR with the same terms cancels out.
            For i = 1 To p - 2
                Temp(i) = Temp(i) Xor Temp(i + 2) Xor (k4 * Temp(i + 1)) Mod 256
            Next i

            ' Undoes the third pass from the right end, again using neighbours that are still in
            ' their scrambled state.
            For i = p To 3 Step -1
                Temp(i) = Temp(i) Xor Temp(i - 2) Xor (k3 * Temp(i - 1)) Mod 256
            Next i

            ' The last two loops undo the second and first passes the same way; after them Temp
            ' holds the original codes.
            For i = 1 To p - 1
                Temp(i) = Temp(i) Xor Temp(i + 1) Xor (k2 * Temp(i + 1)) Mod 256
            Next i

            For i = p To 2 Step -1
                Temp(i) = Temp(i) Xor Temp(i - 1) Xor (k1 * Temp(i - 1)) Mod 256
            Next i

            For i = 1 To p
                Mid$(StrCryptReturn, i, 1) = Chr(Temp(i))
            Next i
            Return StrCryptReturn
        End If
    End Function

    ''' <summary>
    ''' Converts between text and its decimal form: encoding writes every character code as three
    ''' digits, decoding reads the text in groups of three and turns each group back into a
    ''' character. With On Error Resume Next, a group that is not a valid number is dropped instead
    ''' of stopping the conversion, and a trailing group of one or two digits is still read as a
    ''' number.
    ''' </summary>
    Public Function CheckCrypt(ByVal Text As String, ByVal Encrypt As Boolean) As String
        On Error Resume Next
        Dim i As Long
        CheckCrypt = ""
        If Encrypt Then
            For i = 1 To Len(Text)
                ' Format pads each code to three digits, e.g. 65 becomes "065", which is what lets
                ' decoding step through the text in fixed groups of three.
                CheckCrypt = CheckCrypt & Format(Asc(Mid$(Text, i, 1)), "000")
            Next
        Else
            For i = 1 To Len(Text) Step 3
                CheckCrypt = CheckCrypt & Chr(Mid(Text, i, 3))
            Next
        End If
    End Function

    ''' <summary>
    ''' Builds a string from decimal codes written as "(n)" groups, for example "(65)(66)" gives
    ''' "AB". The text is split at ")", every piece except the last loses its "(" and is passed to
    ''' Chr, so it must be numeric or Chr throws to the caller. With no As clause, the declared
    ''' result type is Object holding a String.
    ''' </summary>
    Public Function changeChar(ByVal txt As String)
        Dim strTXTReturn As Object
        strTXTReturn = ""
        Dim strTXTArray = Split(txt, ")")
        Dim strTXT As String
        Dim i As Integer
        ' Stopping at UBound - 1 skips the piece after the last ")", which is empty for
        ' well-formed input; text without any ")" therefore yields an empty result.
        For i = 0 To UBound(strTXTArray) - 1
            strTXT = Replace(strTXTArray(i), "(", "")
            strTXT = Replace(strTXT, ")", "")
            strTXTReturn = strTXTReturn & Chr(strTXT)
        Next
        Return strTXTReturn

    End Function

    ''' <summary>
    ''' BON/Sondernzeichen and BON/SZCharcode are parallel "|" lists. The i-th search string is
    ''' replaced by Chr of the i-th code, so SZCharcode needs at least as many entries. Replacements
    ''' run in list order, so a later search string can match an earlier replacement. An empty
    ''' search string, as when the keys are missing, is skipped.
    ''' </summary>
    Public Function ConvertToZeichen(ByVal txt As String) As String
        Dim Charcode = Split(ASCII, "|")
        Dim UmlautListe = Split(UMLAUTE, "|")
        Dim i As Integer
        For i = 0 To UBound(UmlautListe)
            ' Chr receives each code entry as text converted to an integer, so entries must be
            ' plain decimal numbers; a non-numeric entry throws to the caller.
            If UmlautListe(i) <> "" Then txt = Replace(txt, UmlautListe(i), Chr(Charcode(i)))
        Next
        Return txt
    End Function

    ''' <summary>
    ''' Looks up a staff member by ID and returns the login for mode 1 or the user name for any
    ''' other mode. With tmode 0 the ID is used as given; otherwise ChangePersonalID first drops a
    ''' leading part as long as tKassenID plus one character. No match or any database error gives
    ''' "".
    ''' </summary>
    Public Function setPersonalName(ByVal PersonalID As Long, ByVal mode As Integer, ByVal tmode As Integer, ByVal tKassenID As String) As String
        Dim sPersonal As String = ""
        Dim sSQL As String
        If tmode = 0 Then
            sSQL = "Select UserName, Login FROM tbl_personal WHERE PersonalID =" & PersonalID
        Else
            sSQL = "Select UserName, Login FROM tbl_personal WHERE PersonalID =" + ChangePersonalID(PersonalID, tKassenID)
        End If
        Try
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader
            reader = cmd.ExecuteReader()
            ' If several rows match, the last one read wins.
            While reader.Read
                If mode = 1 Then
                    sPersonal = reader.Item("Login").ToString()
                Else
                    sPersonal = reader.Item("Username").ToString()
                End If
            End While
            dbConn.Close()
        Catch ex As Exception
            sPersonal = ""
        End Try
        Return sPersonal
    End Function

    ''' <summary>
    ''' Removes a leading part of the ID text whose length is that of tKassenID plus one character;
    ''' only lengths are compared, not the digits themselves. Example: PersID 1285 and tKassenID
    ''' "12" give a cut length of 3, and since 4 &gt; 3 the result is "5". An ID no longer than the
    ''' cut length comes back unchanged as text.
    ''' </summary>
    Public Function ChangePersonalID(ByVal PersID As Long, ByVal tKassenID As String) As String
        Dim tPersID As String
        Try
            If Len(CStr(PersID)) > Len(tKassenID & "8") Then
                tPersID = Mid(PersID, Len(tKassenID & "8") + 1, Len(CStr(PersID)) - Len(tKassenID & "8"))
            Else
                tPersID = PersID
            End If
        Catch ex As Exception
            tPersID = PersID
        End Try
        Return tPersID
    End Function

    ''' <summary>
    ''' Returns the ID of the order with the given invoice number as text; with several matches the
    ''' last row read wins, and no match or an error gives "". returnBonID answers the same question
    ''' with the highest ID and "0" as its fallback.
    ''' </summary>
    Public Function setBonNrFromOrder(ByVal LBonID As String) As String
        Dim tmpBON_ID As String
        Try
            tmpBON_ID = ""
            Dim sSQL As String = "Select [ID] as BID From tbl_bestellungen WHERE Rechnungsnr = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            ' OleDb binds parameters by position to the ? placeholders, so the parameter name here
            ' is only a label.
            cmd.Parameters.AddWithValue("@Rechnungsnr", LBonID)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader
            reader = cmd.ExecuteReader()
            While reader.Read
                tmpBON_ID = reader.Item("BID").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpBON_ID = ""
        End Try

        Return tmpBON_ID
    End Function

    ''' <summary>
    ''' Returns the configured name of table TNr, or the number as text when no row matches or the
    ''' query fails; a stored empty name comes back as "".
    ''' </summary>
    Public Function SetTischName(ByVal TNr As Integer) As String
        Dim tName As String
        tName = TNr.ToString
        Try
            Dim sSQL As String = "SELECT t_name FROM tbl_tisch_settings WHERE t_Nr = " & TNr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader
            reader = cmd.ExecuteReader()
            While reader.Read
                tName = reader.Item("t_name").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            tName = TNr.ToString
        End Try
        Return tName
    End Function
    ''' <summary>
    ''' Returns the alias stored in tbl_tische for the receipt number Nr, or Nr as text when there
    ''' is no row or the query fails.
    ''' </summary>
    Public Function setTischAlias(ByVal Nr As Long) As String
        Dim sTischAlias As String
        sTischAlias = Nr.ToString
        Try
            Dim sSQL As String = "Select TischAlias From tbl_tische WHERE BonNr = " & Nr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                sTischAlias = reader.Item("TischAlias").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            sTischAlias = Nr.ToString
        End Try
        Return sTischAlias
    End Function

    ''' <summary>
    ''' Returns an ingredient name with a prefix chosen by zPrefix: "a" gives "ohne ", "b" gives
    ''' "extra ", "c" and any other value give none. zNr is parsed with the invariant culture, so
    ''' decimals need a dot, e.g. "12.0"; text that does not parse, a missing row or a database
    ''' error all give "".
    ''' </summary>
    Public Function ZutatenFromID(ByVal zPrefix As String, ByVal zNr As String) As String
        Dim sZutaten As String
        Dim sPrefix As String = ""
        sZutaten = ""
        Select Case zPrefix
            Case "a"
                sPrefix = "ohne "
            Case "b"
                sPrefix = "extra "
            Case "c"
                sPrefix = ""
        End Select
        Try
            Dim sSQL As String = "SELECT Zutaten FROM TBL_ZUTATEN WHERE zOrID = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@zOrID", Double.Parse(zNr, System.Globalization.CultureInfo.InvariantCulture))
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                sZutaten = sPrefix & reader.Item("Zutaten").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            sZutaten = ""
        End Try
        Return sZutaten
    End Function

    ''' <summary>
    ''' Formats one receipt line from a ListView row using the layout in BON/BonFormulaOne. The
    ''' layout is a chain of "(...)" groups read in threes: field name, width, then a suffix written
    ''' right after the value. PLU and Artikel are left-aligned and padded after the suffix; Preis,
    ''' MwSt., Menge and Summe are right-aligned and padded before the value. Padding fills the
    ''' width minus the length of value plus suffix and is left out when the width is not numeric or
    ''' already used up.
    ''' </summary>
    Public Function GetBonFormule(ByVal listViewItem As ListViewItem) As String
        Dim j As Integer = 0
        Dim i As Integer = 0
        Dim tmpSpace As String = ""
        Dim tmpLine As String = ""
        Dim tmpString As String = ""
        Dim tmpString1 As String = ""
        Dim tmpNewPosLen As String = ""
        Dim tmpPrefix As String = ""
        Dim iBonFormule As String
        Dim mBonFormule As String
        iBonFormule = INI_ReadValueFromSettFile("BON", "BonFormulaOne", "")
        mBonFormule = INI_ReadValueFromSettFile("BON", "BonFormulaMany", "")
        ' Splitting at ")" leaves each group as "(text" plus an empty last piece; a group written
        ' "()" leaves just "(", which the loop treats as empty.
        Dim iBonFormuleArray = Split(iBonFormule, ")")
        Dim mBonFormuleArray = Split(mBonFormule, ")")

        ' Subitem 1 feeds the PLU field, 2 Artikel, 3 Menge, 4 Preis and, multiplied by the
        ' quantity, Summe, and 5 MwSt.; quantity and price are converted with the current culture,
        ' and a non-numeric price throws to the caller.
        Dim PLU_Name As String = listViewItem.SubItems(1).Text
        Dim Art_String As String = listViewItem.SubItems(2).Text
        Dim menge_Char As String = listViewItem.SubItems(3).Text
        Dim iMenge As Double
        If listViewItem.SubItems(3).Text <> "" Then
            iMenge = listViewItem.SubItems(3).Text
        Else
            iMenge = 0
        End If
        ' The price text is converted with the current culture and multiplied by the quantity (0
        ' when empty) before formatting.
        Dim iSumme As String = Format(listViewItem.SubItems(4).Text * iMenge, "#,##0.00;")
        Dim iMwSt As String = listViewItem.SubItems(5).Text
        Dim iPreis As String = Format(CDbl(listViewItem.SubItems(4).Text), "#,##0.00;")
        ' These PLU codes print an empty PLU column, though the padding of that column still
        ' applies.
        If PLU_Name = "ZT" Or PLU_Name = "FREE" Or PLU_Name = "KRT" Then PLU_Name = ""
        ' Only i = 1, 4, 7, ... pass the test below, so each field is read as name at i - 1, width
        ' at i and suffix at i + 1; when the layout's last field ends right after its name,
        ' reading i + 1 runs past the array and throws.
        For i = 1 To UBound(iBonFormuleArray)
            If (i + 2) Mod 3 = 0 And i <= UBound(iBonFormuleArray) Then
                If iBonFormuleArray(i) = "(" Then
                    tmpPrefix = ""
                Else
                    tmpPrefix = Replace(iBonFormuleArray(i).ToString, "(", "")
                End If
                If iBonFormuleArray(i + 1) = "(" Then
                    tmpNewPosLen = ""
                Else
                    tmpNewPosLen = Replace(iBonFormuleArray(i + 1).ToString, "(", "")
                End If
                ' Worked example: layout "(PLU)(5)(-)(Preis)(8)()" splits into "(PLU", "(5", "(-",
                ' "(Preis", "(8", "(" and "". With PLU "12" the first field gives "12-" plus 2
                ' spaces (5 - 3); with price text "3,50" the second gives 4 spaces then "3,50", so
                ' the line is "12-      3,50". Field names other than these six add nothing.
                Select Case iBonFormuleArray(i - 1)
                    Case "(PLU"
                        If IsNumeric(tmpPrefix) Then
                            If Len(PLU_Name) + Len(tmpNewPosLen) < CInt(tmpPrefix) Then
                                tmpSpace = Space(CInt(tmpPrefix) - (Len(PLU_Name) + Len(tmpNewPosLen)))
                            Else
                                tmpSpace = ""
                            End If
                        Else
                            tmpSpace = ""
                        End If
                        tmpLine = tmpLine & PLU_Name & tmpNewPosLen & tmpSpace
                    Case "(Artikel"
                        If IsNumeric(tmpPrefix) Then
                            If Len(Art_String) + Len(tmpNewPosLen) < CInt(tmpPrefix) Then
                                tmpSpace = Space(CInt(tmpPrefix) - (Len(Art_String) + Len(tmpNewPosLen)))
                            Else
                                tmpSpace = ""
                            End If
                        Else
                            tmpSpace = ""
                        End If
                        ' Unlike the other fields, Artikel is preceded by one space and cut to the
                        ' width with Left, which calls CInt on the width outside the IsNumeric
                        ' test, so this field needs a numeric width. The padding is computed from
                        ' the uncut text and without that extra space.
                        tmpLine = tmpLine & " " & Left(Art_String, CInt(tmpPrefix)) & tmpNewPosLen & tmpSpace
                    Case "(Preis"
                        If IsNumeric(tmpPrefix) Then
                            If Len(iPreis) + Len(tmpNewPosLen) < CInt(tmpPrefix) Then
                                tmpSpace = Space(CInt(tmpPrefix) - (Len(iPreis) + Len(tmpNewPosLen)))
                            Else
                                tmpSpace = ""
                            End If
                        Else
                            tmpSpace = ""
                        End If
                        tmpLine = tmpLine & tmpSpace & iPreis & tmpNewPosLen
                    Case "(MwSt."
                        If IsNumeric(tmpPrefix) Then
                            If Len(iMwSt) + Len(tmpNewPosLen) < CInt(tmpPrefix) Then
                                tmpSpace = Space(CInt(tmpPrefix) - (Len(iMwSt) + Len(tmpNewPosLen)))
                            Else
                                tmpSpace = ""
                            End If
                        Else
                            tmpSpace = ""
                        End If
                        tmpLine = tmpLine & tmpSpace & iMwSt & tmpNewPosLen
                    Case "(Menge"
                        If IsNumeric(tmpPrefix) Then
                            If Len(menge_Char) + Len(tmpNewPosLen) < CInt(tmpPrefix) Then
                                tmpSpace = Space(CInt(tmpPrefix) - (Len(menge_Char) + Len(tmpNewPosLen)))
                            Else
                                tmpSpace = ""
                            End If
                        Else
                            tmpSpace = ""
                        End If
                        tmpLine = tmpLine & tmpSpace & menge_Char & tmpNewPosLen
                    Case "(Summe"
                        If IsNumeric(tmpPrefix) Then
                            If Len(iSumme) + Len(tmpNewPosLen) < CInt(tmpPrefix) Then
                                tmpSpace = Space(CInt(tmpPrefix) - (Len(iSumme) + Len(tmpNewPosLen)))
                            Else
                                tmpSpace = ""
                            End If
                        Else
                            tmpSpace = ""
                        End If

                        tmpLine = tmpLine & tmpSpace & iSumme & tmpNewPosLen

                End Select
            End If
        Next
        Return tmpLine

    End Function

    ''' <summary>
    ''' Same lookup as SetTischName for a Long number; BonTitleText relies on it returning the
    ''' number text, not "", when no settings row exists.
    ''' </summary>
    Public Function TischNameFromID(ByVal Nr As Long) As String
        Dim sTischname As String = Nr.ToString
        Try
            Dim sSQL As String = "SELECT t_name FROM TBL_TISCH_SETTINGS WHERE t_Nr = " & Nr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                sTischname = reader.Item("t_name").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            sTischname = Nr.ToString
        End Try
        Return sTischname
    End Function

    ''' <summary>
    ''' Builds the receipt heading. Without a level (tEbeneID 0) and with a table number, mode 1
    ''' shows the table's configured name, mode 2 "Tresenverkauf" and mode 3 "außer Haus"; other
    ''' modes and table 0 give "". With a level, the result is the level name and the level-table
    ''' name joined by ", ", each falling back to its number when not found.
    ''' </summary>
    Public Function BonTitleText(ByRef TischNr As Integer, ByVal tEbeneID As Integer, ByVal tSettMode As Integer) As String
        Dim tTitlText As String
        tTitlText = ""
        If tEbeneID = 0 Then
            If TischNr <> 0 Then
                Select Case tSettMode
                    Case 1
                        ' TischNameFromID returns the number text when no row exists, so the
                        ' "Tisch: " form appears only when a stored name is empty; the lookup runs
                        ' twice, once for the test and once for the value.
                        If TischNameFromID(TischNr) <> "" Then
                            tTitlText = TischNameFromID(TischNr)
                        Else
                            tTitlText = "Tisch: " & TischNr
                        End If
                    Case 2
                        tTitlText = "Tresenverkauf"
                    Case 3
                        tTitlText = "außer Haus"
                End Select
            Else
                tTitlText = ""
            End If

        Else
            tTitlText = EbeneNameFromID(tEbeneID) + ", " + EbeneTischNameFromID(TischNr)
        End If
        Return tTitlText
    End Function

    ''' <summary>
    ''' Returns ED_NAME of the TBL_EBENE_DETAILS row whose ED_OID is Nr, or Nr as text when none is
    ''' found or the query fails.
    ''' </summary>
    Public Function EbeneTischNameFromID(ByVal Nr As Long) As String
        Dim sTischname As String = Nr.ToString
        Try
            Dim sSQL As String = "SELECT ED_NAME FROM TBL_EBENE_DETAILS WHERE ED_OID = " & Nr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                sTischname = reader.Item("ED_NAME").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            sTischname = Nr.ToString
        End Try
        Return sTischname
    End Function
    ''' <summary>
    ''' Returns E_NAME of the TBL_TISCH_EBENE row whose E_OID is Nr, or Nr as text when none is
    ''' found or the query fails.
    ''' </summary>
    Public Function EbeneNameFromID(ByVal Nr As Long) As String
        Dim sEbenename As String = Nr.ToString
        Try
            Dim sSQL As String = "SELECT E_NAME FROM TBL_TISCH_EBENE WHERE E_OID = " & Nr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                sEbenename = reader.Item("E_NAME").ToString()
            End While
            dbConn.Close()
        Catch ex As Exception
            sEbenename = Nr.ToString
        End Try
        Return sEbenename
    End Function
    ''' <summary>
    ''' Copies tpProdVol into tpBestellPrint for every tbl_temp row of the given mode and receipt
    ''' ID, so that column holds the quantity as it was when this call ran. Errors are ignored, so a
    ''' failed update leaves the old values with no notice to the caller.
    ''' </summary>
    Public Sub SavePrintSaldo(ByVal aMode As Integer, ByVal aBonID As Integer)
        Try
            Dim sSQL As String = "UPDATE tbl_temp SET tpBestellPrint = tpProdVol WHERE tpMode = " & aMode & " AND tpBonID = " & aBonID
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            cmd.ExecuteNonQuery()
            dbConn.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same as SavePrintSaldo, but the copy goes into tpBestellTalonPrint.
    ''' </summary>
    Public Sub SavePrintTalon(ByVal aMode As Integer, ByVal aBonID As Integer)
        Try
            Dim sSQL As String = "UPDATE tbl_temp SET tpBestellTalonPrint = tpProdVol WHERE tpMode = " & aMode & " AND tpBonID = " & aBonID
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            cmd.ExecuteNonQuery()
            dbConn.Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Fills the combo box with active payment methods from TBL_ZAHLUNG in ZMID order, bound
    ''' through a BindingSource so DisplayMember shows ZMNAME and ValueMember gives ZMID as text. A
    ''' non-empty textTitle is added first under key "0" and becomes the selected entry. If a ZMID
    ''' is "0" while a title is given, Add throws on the duplicate key and the combo stays cleared
    ''' and unbound; with no entries at all, selecting index 0 throws after binding and is ignored.
    ''' </summary>
    Public Sub setZahlList(ByVal comboText As ComboBox, ByVal textTitle As String)
        comboText.Items.Clear()

        Dim Zahldic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        If textTitle <> "" Then
            Zahldic.Add("0", textTitle)
        End If

        Try
            Dim sSQL As String = "SELECT * FROM TBL_ZAHLUNG WHERE ZMAKTIV = 1 ORDER BY ZMID"
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read()
                Zahldic.Add(reader.Item("ZMID").ToString(), reader.Item("ZMNAME").ToString)
            End While
            dbConn.Close()
            comboText.DataSource = New BindingSource(Zahldic, Nothing)
            comboText.DisplayMember = "Value"
            comboText.ValueMember = "Key"
            comboText.SelectedIndex = 0

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True when tbl_BonNr holds at least one row with a non-null BonNr, since Count skips nulls;
    ''' an empty table or a failing query gives False. setBonNr uses it to choose between UPDATE and
    ''' INSERT.
    ''' </summary>
    Public Function CheckTempBonNr() As Boolean
        Dim bCheck As Boolean
        Try
            Dim sSQL As String = "SELECT Count(BonNr) As Anzahl FROM tbl_BonNr"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                If reader.Item("Anzahl") > 0 Then
                    bCheck = True
                End If

            End While
            dbConn.Close()
        Catch ex As Exception
            bCheck = False
        End Try
        Return bCheck
    End Function
    ''' <summary>
    ''' Returns the highest invoice number as stored, or "00000" when there is none or the query
    ''' fails.
    ''' </summary>
    Public Function setMaxBonNr() As String
        Dim sLastNr As String = "00000"
        Try
            Dim sSQL As String = "Select Max(Rechnungsnr) As Bonnr FROM tbl_bestellungen"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                ' Max over an empty table still returns one row holding Null, which keeps the
                ' "00000" default.
                If IsDBNull(reader.Item("BonNr")) = False Then
                    sLastNr = reader.Item("BonNr").ToString
                End If
            End While
            dbConn.Close()
        Catch ex As Exception

        End Try
        Return sLastNr
    End Function

    ''' <summary>
    ''' Produces the next receipt number and stores it. The current value comes from tbl_BonNr; when
    ''' that table holds no number, the highest invoice number from setMaxBonNr is used instead. The
    ''' number is incremented while keeping its width, so "00041" becomes "00042", but "99999"
    ''' becomes "100000". The new number is then written back to tbl_BonNr.
    ''' </summary>
    Public Function setBonNr() As String
        Dim sNewNr As String = ""
        Dim sMaxNr As String = ""
        Dim sSQL As String = ""
        Try
            Dim sSQL1 As String = "Select Max(Bonnr) As MaxBonNr FROM tbl_BonNr"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL1, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                If IsDBNull(reader.Item("MaxBonNr")) = False Then
                    sMaxNr = reader.Item("MaxBonNr").ToString
                Else
                    ' With an empty counter table and no orders, setMaxBonNr gives "00000", so the
                    ' first number issued is "00001".
                    sMaxNr = setMaxBonNr()
                End If
            End While

            dbConn.Close()
            ' CLng drops leading zeros, and Right over a zero-prefixed string restores them to the
            ' stored width: Right("00000" & 42, 5) gives "00042".
            If Len(CStr(CLng(sMaxNr) + 1)) < Len(sMaxNr) Then
                sNewNr = Right("00000" & (CLng(sMaxNr) + 1), Len(sMaxNr))
            Else
                sNewNr = (CLng(sMaxNr) + 1)
            End If
            Try
                ' CheckTempBonNr opens its own connection while dbConn is closed, and dbConn is
                ' then reopened for the write. The UPDATE has no WHERE clause, so every row of
                ' tbl_BonNr receives the new number.
                If CheckTempBonNr() = True Then
                    sSQL = "UPDATE tbl_BonNr SET BonNr = ?"
                Else
                    sSQL = "INSERT INTO tbl_BonNr (BonNr) VALUES (?)"
                End If
                cmd = New OleDb.OleDbCommand(sSQL, dbConn)
                cmd.Parameters.AddWithValue("@BonNr", sNewNr)
                dbConn.Open()
                cmd.ExecuteNonQuery()
                dbConn.Close()
            Catch ex As Exception
                sNewNr = ""
            End Try
        Catch ex As Exception

        End Try
        ' The result is "" when storing the new number fails, when the stored number is not
        ' numeric or when the read fails.
        Return sNewNr
    End Function

    ''' <summary>
    ''' Builds a multi-line customer block for the tbl_kunden row with oKID = KID: "Kunden-Nr.: "
    ''' with the number, then company, name and street each on a new line when not empty, then the
    ''' postcode and a space on a new line with the city appended on the same line. If the postcode
    ''' is empty, the city is appended to the previous line without a break. No row or an error
    ''' gives "".
    ''' </summary>
    Public Function getKundeDetails(ByVal KID As Long) As String
        Dim sKundenDetails As String = ""
        Try
            Dim sSQL As String = "SELECT * FROM tbl_kunden WHERE (oKID = " & KID & ")"
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read()
                sKundenDetails = "Kunden-Nr.: " & reader.Item("KNummer").ToString()
                If reader.Item("KFirma").ToString <> "" Then sKundenDetails = sKundenDetails & vbCrLf & reader.Item("KFirma")
                If reader.Item("KName").ToString <> "" Then sKundenDetails = sKundenDetails & vbCrLf & reader.Item("KName")
                If reader.Item("KStrasse").ToString <> "" Then sKundenDetails = sKundenDetails & vbCrLf & reader.Item("KStrasse")
                ' Postcode "12345" and city "X" end the block with the line "12345 X".
                If reader.Item("KPLZ").ToString <> "" Then sKundenDetails = sKundenDetails & vbCrLf & reader.Item("KPLZ") & " "
                If reader.Item("KOrt").ToString <> "" Then sKundenDetails = sKundenDetails & reader.Item("KOrt")
            End While
            dbConn.Close()
        Catch ex As Exception
        End Try
        Return sKundenDetails
    End Function

    ''' <summary>
    ''' Returns the highest order ID for the invoice number as text, or "0" when none matches, the
    ''' value is null or the query fails.
    ''' </summary>
    Public Function returnBonID(ByVal aBonNr As String) As String
        Dim sBON_ID As String
        Dim sSQL As String
        sBON_ID = "0"
        Try
            sSQL = "Select Max([ID]) As BID FROM tbl_bestellungen WHERE Rechnungsnr = ?"
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@Rechnungsnr", aBonNr)
            dbConn.Open()
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                If IsDBNull(reader.Item("BID")) = False Then
                    sBON_ID = reader.Item("BID").ToString()
                Else
                    sBON_ID = "0"
                End If
            End While
            dbConn.Close()

        Catch ex As Exception

        End Try
        Return sBON_ID
    End Function

    ''' <summary>
    ''' Reads a count from the license file: the text is read as Windows-1252, split at CR LF, and
    ''' from the third line everything from character 29 on is taken. Dashes are removed, the rest
    ''' goes to DecryptText with key 21, every "k" is removed from the result and the remainder is
    ''' converted to Integer. A missing or empty file, fewer than three lines or a third line of 28
    ''' characters or fewer all give 0; a non-numeric result makes the conversion throw to the
    ''' caller.
    ''' </summary>
    Public Function NumberAndroidDevices() As Integer
        Dim tLizenzByte As Integer
        tLizenzByte = 0
        If Not File.Exists(strLizFile) Then
            Return tLizenzByte
        End If

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)
        Dim Zeile As String = System.IO.File.ReadAllText(strLizFile, enc)
        If Zeile <> "" Then
            Dim arrstr As Object
            Dim strLizNumber As String
            Try
                arrstr = Split(Zeile, vbNewLine)
                strLizNumber = Mid(arrstr(2), 29, Len(arrstr(2)))
            Catch ex As Exception
                strLizNumber = ""
            End Try

            If strLizNumber <> "" Then
                tLizenzByte = Replace(DecryptText(Replace(strLizNumber, "-", ""), 21), "k", "")
            Else
                tLizenzByte = 0
            End If
        Else
            tLizenzByte = 0
        End If
        Return tLizenzByte
    End Function

    ''' <summary>
    ''' Decodes text made of three-character groups: the first half of the text, upper-cased, is one
    ''' stream, and the upper-cased whole with every occurrence of that half removed is the other.
    ''' Each group becomes Chr(first two characters as a number + code of the third character -
    ''' Asc(key)), and the result alternates one character from the first stream and one from the
    ''' second for each group position. Lengths that do not fit this grouping can index past enc and
    ''' throw to the caller.
    ''' </summary>
    Public Function DecryptText(ByVal txt As String, ByVal key As Integer) As String
        Dim strReturnKey As String
        Dim dummykey As String
        Dim encKey As String
        Dim enc() As String
        Dim charCount As Integer
        Dim encChar As String
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim k As Integer = 0
        Dim ic As Integer = 0
        encChar = ""
        strReturnKey = ""
        dummykey = ""
        ' Len(txt) / 2 cuts the text into two equal halves when its length is even.
        encKey = UCase(Mid(txt, 1, Len(txt) / 2))
        dummykey = Replace(UCase(txt), encKey, "")
        ' enc is indexed by each group's start position (1, 4, 7, ...) rather than by group
        ' number, so it is sized to the length of the first half.
        ReDim Preserve enc(Len(encKey) - 1)
        For ic = 1 To Len(encKey)
            If ic = 1 Or (ic - 1) Mod 3 = 0 Then
                encChar = Mid(encKey, ic, 3)
                ' Asc receives key as text and reads only its first character, so only the key's
                ' first digit enters the calculation.
                i = CInt(Left(encChar, 2))
                k = Asc(Mid(encChar, Len(encChar), 1))
                encChar = Chr(i + k - Asc(key))
                enc(ic) = encChar
            End If
        Next
        For j = 1 To Len(dummykey)
            If j = 1 Or (j - 1) Mod 3 = 0 Then
                encChar = Mid(dummykey, j, 3)
                i = CInt(Left(encChar, 2))
                k = Asc(Mid(encChar, Len(encChar), 1))
                encChar = Chr(i + k - Asc(key))
                strReturnKey = strReturnKey + enc(j) + encChar
            End If
        Next
        Return strReturnKey
    End Function

    ''' <summary>
    ''' Appends a row to TBL_AUSWERTUNG on the protocol connection with the current time as
    ''' dd.MM.yyyy HH:mm:ss text, the action text and a check value: the current time's digits
    ''' ddMMyyyyHHmmss read as a number plus the length of sText, encrypted by StrCrypt with key 30.
    ''' Reading the digits as a number drops a leading zero of the day. Every step is inside the
    ''' Try, so any error is swallowed and the caller continues.
    ''' </summary>
    Public Sub LogWrite(ByVal sText As String)
        Dim sSQL As String
        Try
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnectionProtokoll
            sSQL = "INSERT INTO TBL_AUSWERTUNG " & _
            "(Datum, Aktion, Checkprotocol) VALUES " & _
            "(@param1, @param2, @param3)"
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            ' Parameters are bound in the order they are added, which matches @param1 to @param3
            ' in the statement.
            cmd.Parameters.AddWithValue("@param1", Date.Now.ToString("dd.MM.yyyy HH:mm:ss"))
            cmd.Parameters.AddWithValue("@param2", sText)
            cmd.Parameters.AddWithValue("@param3", StrCrypt(CDbl(Date.Now.ToString("ddMMyyyyHHmmss")) + Len(sText), 30, True))
            cmd.ExecuteNonQuery()
            dbConn.Close()
            cmd = Nothing
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns ZMBAR of the payment method with the given name, or 0 when it is null, missing or
    ''' the query fails.
    ''' </summary>
    Public Function getBarMode(ByVal zMethode As String) As Integer
        Dim iBarMode As Integer = 0
        Try
            Dim sSQL As String = "SELECT ZMBAR FROM TBL_ZAHLUNG WHERE ZMNAME = ?"
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@ZMNAME", zMethode)
            dbConn.Open()
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                If IsDBNull(reader.Item("ZMBAR")) = False Then
                    iBarMode = reader.Item("ZMBAR")
                Else
                    iBarMode = 0
                End If
            End While
            dbConn.Close()
        Catch ex As Exception
            iBarMode = 0
        End Try
        Return iBarMode
    End Function

    ''' <summary>
    ''' Loads the voucher named gsNr from TBL_GS, turning null fields into "" and a null price into
    ''' "0", then passes the values and sCopy to getGSBonPrint. A database error is shown in a
    ''' message box; printing is called afterwards in every case, with the empty defaults when
    ''' nothing was read.
    ''' </summary>
    Public Sub LoadGSBon(ByVal gsNr As String, ByVal sCopy As Short)
        Dim gsCode As String = ""
        Dim gsDescr As String = ""
        Dim gsText As String = ""
        Dim gsVon As String = ""
        Dim gsBis As String = ""
        Dim gsPreis As String = ""
        Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim reader As System.Data.OleDb.OleDbDataReader
        Try
            cmd = New System.Data.OleDb.OleDbCommand("SELECT * FROM TBL_GS WHERE GS_NAME = ?", dbConn)
            cmd.Parameters.AddWithValue("@GS_NAME", gsNr)
            dbConn.Open()
            reader = cmd.ExecuteReader
            While reader.Read()
                gsCode = IIf(IsDBNull(reader!GS_CODE), "", reader!GS_CODE)
                gsDescr = IIf(IsDBNull(reader!GS_DESCR), "", reader!GS_DESCR)
                gsText = IIf(IsDBNull(reader!GS_TEXT), "", reader!GS_TEXT)
                gsVon = IIf(IsDBNull(reader!GS_VON), "", reader!GS_VON)
                gsBis = IIf(IsDBNull(reader!GS_BIS), "", reader!GS_BIS)
                gsPreis = IIf(IsDBNull(reader!GS_PRICE), "0", reader!GS_PRICE)
            End While
            dbConn.Close()
        Catch
            MessageBox.Show(Err.Description)
        End Try
        cmd = Nothing
        reader = Nothing
        getGSBonPrint(gsNr, gsCode, gsDescr, gsText, gsVon, gsBis, gsPreis, sCopy)
    End Sub
    ''' <summary>
    ''' Turns voucher gsNr into a rest voucher: TBL_GS gets status 5, the remaining value as its
    ''' price and the GS_REST text, then the TBL_TEMP line with that voucher number as tpEAN gets
    ''' price gsRestPreis - gsPreis and PLU "GSR", and the voucher is printed again. Both updates
    ''' ignore errors, so each later step and both log entries happen even when an earlier update
    ''' failed.
    ''' </summary>
    Public Sub RestGSSave(ByVal gsNr As String, ByVal gsPreis As Double, ByVal gsRestPreis As Double)
        Dim Curr As String = INI_ReadValueFromSettFile("GLOBAL", "smCurrency", "")
        Try
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            ' Replace works on the Double's current-culture text, turning a decimal comma into the
            ' dot the SQL literal needs, e.g. 12,5 under a German culture becomes "12.5".
            Dim cmd As New System.Data.OleDb.OleDbCommand("UPDATE TBL_GS SET GS_STATUS = 5, GS_PRICE = " & Replace(gsRestPreis, ",", ".") & ", GS_REST = 'Restgutschein' WHERE GS_NAME = ?", dbConn)
            cmd.Parameters.AddWithValue("@GS_NAME", gsNr)
            dbConn.Open()
            cmd.ExecuteNonQuery()
            dbConn.Close()
        Catch
        End Try
        LogWrite("Restgutschein erstellen: " & Format(gsRestPreis.ToString, "#,##0.00;") & "| Wert: " & Format(gsPreis.ToString, "#,##0.00;") & "| Gutscheinnummer: " & gsNr)
        'carry out Code to reset GS-Nummer!
        Try
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            ' With a value of 50 and a rest of 20, the line price becomes -30.
            Dim cmd As New System.Data.OleDb.OleDbCommand("UPDATE TBL_TEMP SET tpProdPrice = " & Replace(gsRestPreis - gsPreis, ",", ".") & ", tpPLU = 'GSR' WHERE tpEAN = ?", dbConn)
            cmd.Parameters.AddWithValue("@tpEAN", gsNr)
            dbConn.Open()
            cmd.ExecuteNonQuery()
            dbConn.Close()
        Catch
        End Try
        ' The reprint reads the voucher back from TBL_GS, so it shows the values written by the
        ' first update.
        LoadGSBon(gsNr, 0)
        LogWrite("Restgutschein drucken: " & gsNr)
    End Sub
    ''' <summary>
    ''' Returns the earliest tpDate of the TBL_TEMP lines of receipt BonID as "yyyy-MM-ddTHH:mm:ss";
    ''' the T is not a format code and stays literal. BonID must parse with the invariant culture; a
    ''' null minimum, a parse error or a database error all give the current time instead.
    ''' </summary>
    Public Function GetMinDateArtikel(ByVal BonID As String) As String
        Dim mDate As DateTime
        Try
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand("SELECT MIN(tpDate) as mDate FROM TBL_TEMP WHERE tpBonID = ?", dbConn)
            cmd.Parameters.AddWithValue("@tpBonID", Double.Parse(BonID, System.Globalization.CultureInfo.InvariantCulture))
            Dim reader As System.Data.OleDb.OleDbDataReader
            dbConn.Open()
            reader = cmd.ExecuteReader
            While reader.Read()
                If IsDBNull(reader("mDate")) = False Then
                    mDate = reader.Item("mDate")
                Else
                    mDate = Now()
                End If
            End While
            dbConn.Close()
        Catch ex As Exception
            mDate = Now()
        End Try
        Return Format(mDate, "yyyy-MM-ddTHH:mm:ss")
    End Function
    ''' <summary>
    ''' Returns the highest ID in TBL_VWAREN; on an empty table MAX yields Null, assigning that to a
    ''' Long throws, and the handler returns 0 like any other failure.
    ''' </summary>
    Public Function getLastTempID() As Long
        Dim tmpID As Long
        Try
            Dim sSQL As String = "SELECT MAX([ID]) As maxID FROM TBL_VWAREN"
            Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpID = reader.Item("maxID")
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpID = 0
        End Try
        Return tmpID
    End Function

    ''' <summary>
    ''' Returns the smallest BON_ID among Bonkopf rows with Z_NR = zNr as text, or "0" when there
    ''' are none or the query fails.
    ''' </summary>
    Public Function getZ_START_ID(ByVal zNr As Long) As String
        Dim tmpID As String = "0"
        Try
            Dim sSQL As String = "SELECT MIN(BON_ID) as minID FROM Bonkopf WHERE Z_NR = " & zNr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                ' IIf evaluates both of its arguments, so reader.Item is read even when null; the
                ' chosen value is then converted to String.
                tmpID = IIf(IsDBNull(reader.Item("minID")), "0", reader.Item("minID"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpID = "0"
        End Try
        Return tmpID
    End Function

    ''' <summary>
    ''' Returns the largest BON_ID for Z_NR = zNr under the alias minID, with the same "0" defaults
    ''' as getZ_START_ID.
    ''' </summary>
    Public Function getZ_ENDE_ID(ByVal zNr As Long) As String
        Dim tmpID As String = "0"
        Try
            Dim sSQL As String = "SELECT MAX(BON_ID) as minID FROM Bonkopf WHERE Z_NR = " & zNr
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpID = IIf(IsDBNull(reader.Item("minID")), "0", reader.Item("minID"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpID = "0"
        End Try
        Return tmpID
    End Function

    ''' <summary>
    ''' Returns BON_START of the order with that invoice number, or "" when null, missing or
    ''' failing; getBON_ENDE does the same for BON_ENDE.
    ''' </summary>
    Public Function getBON_START(ByVal BNR As String) As String
        Dim tmpTime As String = ""
        Try
            Dim sSQL As String = "SELECT BON_START FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@Rechnungsnr", BNR)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpTime = IIf(IsDBNull(reader.Item("BON_START")), "", reader.Item("BON_START"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpTime = ""
        End Try
        Return tmpTime
    End Function

    Public Function getBON_ENDE(ByVal BNR As String) As String
        Dim tmpTime As String = ""
        Try
            Dim sSQL As String = "SELECT BON_ENDE FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@Rechnungsnr", BNR)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpTime = IIf(IsDBNull(reader.Item("BON_ENDE")), "", reader.Item("BON_ENDE"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpTime = ""
        End Try
        Return tmpTime
    End Function
    ''' <summary>
    ''' Returns TSE_TANR of the matching order. A null value or an error gives "0", but no matching
    ''' order leaves the initial "" in place.
    ''' </summary>
    Public Function getBON_TANR(ByVal BNR As String) As String
        Dim tmpTANr As String = ""
        Try
            Dim sSQL As String = "SELECT TSE_TANR FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@Rechnungsnr", BNR)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpTANr = IIf(IsDBNull(reader.Item("TSE_TANR")), "0", reader.Item("TSE_TANR"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpTANr = "0"
        End Try
        Return tmpTANr
    End Function
    ''' <summary>
    ''' Returns TSE_TA_SIGZ with the same defaults as getBON_TANR: "0" for null or error, "" when no
    ''' order matches.
    ''' </summary>
    Public Function getBON_SIGZ(ByVal BNR As String) As String
        Dim tmpSigZ As String = ""
        Try
            Dim sSQL As String = "SELECT TSE_TA_SIGZ FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@Rechnungsnr", BNR)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpSigZ = IIf(IsDBNull(reader.Item("TSE_TA_SIGZ")), "0", reader.Item("TSE_TA_SIGZ"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpSigZ = "0"
        End Try
        Return tmpSigZ
    End Function
    ''' <summary>
    ''' Returns TSE_TA_SIG of the matching order, or "" for null, no match or error.
    ''' </summary>
    Public Function getBON_SIG(ByVal BNR As String) As String
        Dim tmpSig As String = ""
        Try
            Dim sSQL As String = "SELECT TSE_TA_SIG FROM TBL_BESTELLUNGEN WHERE Rechnungsnr = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@Rechnungsnr", BNR)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpSig = IIf(IsDBNull(reader.Item("TSE_TA_SIG")), "", reader.Item("TSE_TA_SIG"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpSig = ""
        End Try
        Return tmpSig
    End Function
    ''' <summary>
    ''' Returns UST_SCHLUESSEL for the tax rate iTax, which is parsed with the invariant culture and
    ''' so needs a dot as decimal separator, e.g. "7.0"; a null key, no match or any failure gives
    ''' 0.
    ''' </summary>
    Public Function getUSTfromTax(ByVal iTax As String) As Integer
        Dim USTSchlüssel As Integer = 0
        Try
            Dim sSQL As String = "SELECT UST_SCHLUESSEL FROM TBL_TAX WHERE tax = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@tax", Double.Parse(iTax, System.Globalization.CultureInfo.InvariantCulture))
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                USTSchlüssel = IIf(IsDBNull(reader.Item("UST_SCHLUESSEL")), 0, reader.Item("UST_SCHLUESSEL"))
            End While
            dbConn.Close()
        Catch ex As Exception
            USTSchlüssel = 0
        End Try
        Return USTSchlüssel
    End Function
    ''' <summary>
    ''' Reads block iBlock through the SDX functions: SDX_Find must give a positive result, SDX_Open
    ''' with the fixed ID below must give a non-negative result, which is kept as the handle, and
    ''' SDX_Read fills a 512-character buffer. A find result of 0 or any negative result gives "";
    ''' on success the buffer is returned without trimming the null characters it was filled with.
    ''' </summary>
    Public Function readSDXData(ByVal iBlock As Integer) As String
        Dim result As Integer
        Dim iSDX_Handle As Integer
        Dim iSDX_ID As Short
        Dim iSDX_CardID As Integer
        Dim iLastPos As Integer
        Dim sSDX_Data As String
        Dim sSDX_Handle As String
        Dim sSDX_BLOCK As String

        ' Suche der Versuchskarte
        result = SDX.SDX_Find()
        If (result < 0) Then
            Return ""

        ElseIf (result = 0) Then
            Return ""
        End If

        ' Testkarte öffnen
        sSDX_Handle = "1693935283"

        iSDX_CardID = Val(sSDX_Handle)
        result = SDX.SDX_Open(1, iSDX_CardID, iLastPos)

        If (result < 0) Then
            Return ""
        End If

        iSDX_Handle = result

        ' Daten lesen
        sSDX_BLOCK = iBlock.ToString

        ' Val turns the block number text back into a number stored in a Short, so iBlock must fit
        ' the Short range.
        iSDX_ID = Val(sSDX_BLOCK)
        sSDX_Data = New String(vbNullChar, 512)
        result = SDX.SDX_Read(iSDX_Handle, iSDX_ID, sSDX_Data)

        If (result < 0) Then
            Return ""
        End If

        Return sSDX_Data
    End Function

    ''' <summary>
    ''' Returns one column of Stamm_TSE chosen by mode: 1 TSE_SERIAL, 2 TSE_SIG_ALGO, 3
    ''' TSE_ZEITFORMAT, 4 TSE_PD_ENCODING, 5 TSE_PUBLIC_KEY, 6 and 7 the two TSE_ZERTIFIKAT columns.
    ''' Null, other modes, no row or an error give ""; with several rows the last one wins.
    ''' </summary>
    Public Function LoadTSEData(ByVal mode As Integer) As String
        Dim tmpString As String
        tmpString = ""
        Try
            Dim sSQL As String = "SELECT * FROM Stamm_TSE"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                If mode = 1 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_SERIAL")), "", reader.Item("TSE_SERIAL"))
                ElseIf mode = 2 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_SIG_ALGO")), "", reader.Item("TSE_SIG_ALGO"))
                ElseIf mode = 3 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_ZEITFORMAT")), "", reader.Item("TSE_ZEITFORMAT"))
                ElseIf mode = 4 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_PD_ENCODING")), "", reader.Item("TSE_PD_ENCODING"))
                ElseIf mode = 5 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_PUBLIC_KEY")), "", reader.Item("TSE_PUBLIC_KEY"))
                ElseIf mode = 6 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_ZERTIFIKAT_I")), "", reader.Item("TSE_ZERTIFIKAT_I"))
                ElseIf mode = 7 Then
                    tmpString = IIf(IsDBNull(reader.Item("TSE_ZERTIFIKAT_II")), "", reader.Item("TSE_ZERTIFIKAT_II"))
                End If
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpString = ""
        End Try
        Return tmpString
    End Function

    ''' <summary>
    ''' Returns one column of the TBL_KUNDEN row whose [ID] is KID, chosen by mode from 1 (KName) to
    ''' 7 (K_USTID); null, other modes, no row or an error give "". It matches on [ID], while
    ''' getKundeDetails matches on oKID.
    ''' </summary>
    Public Function loadKundenData(ByVal KID As Long, ByVal mode As Integer) As String
        Dim tmpString As String
        tmpString = ""
        Try
            Dim sSQL As String = "SELECT * FROM TBL_KUNDEN WHERE [ID] = " & KID
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                If mode = 1 Then
                    tmpString = IIf(IsDBNull(reader.Item("KName")), "", reader.Item("KName"))
                ElseIf mode = 2 Then
                    tmpString = IIf(IsDBNull(reader.Item("K_TYP")), "", reader.Item("K_TYP"))
                ElseIf mode = 3 Then
                    tmpString = IIf(IsDBNull(reader.Item("KSTRASSE")), "", reader.Item("KSTRASSE"))
                ElseIf mode = 4 Then
                    tmpString = IIf(IsDBNull(reader.Item("KPLZ")), "", reader.Item("KPLZ"))
                ElseIf mode = 5 Then
                    tmpString = IIf(IsDBNull(reader.Item("KORT")), "", reader.Item("KORT"))
                ElseIf mode = 6 Then
                    tmpString = IIf(IsDBNull(reader.Item("KLAND")), "", reader.Item("KLAND"))
                ElseIf mode = 7 Then
                    tmpString = IIf(IsDBNull(reader.Item("K_USTID")), "", reader.Item("K_USTID"))
                End If
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpString = ""
        End Try
        Return tmpString
    End Function

    ''' <summary>
    ''' Returns the next Z number as text: the highest Nr in tbl_zabschlag read as a number, plus
    ''' one, so 41 gives "42" and an empty table gives "1". An error is treated like an empty table.
    ''' </summary>
    Public Function getLastZNummer() As String
        Dim CNr As String
        CNr = "0"
        Try
            Dim sSQL As String = "Select Max(cdbl(Nr)) As Counter From tbl_zabschlag"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                CNr = IIf(IsDBNull(reader.Item("Counter")), "0", reader.Item("Counter"))
            End While
            dbConn.Close()
        Catch ex As Exception
            CNr = "0"
        End Try
        ' CNr holds the maximum as current-culture text, which CDbl reads back with the same
        ' culture before adding one.
        CNr = (CDbl(CNr) + 1).ToString
        Return CNr
    End Function


    ''' <summary>
    ''' Returns the same next number as getLastZNummer, but held in a Long, so a fractional maximum
    ''' is rounded to a whole number; the Long sum is converted to String on return.
    ''' </summary>
    Public Function getLastZNummer22() As String
        'Just for test to speed up
        Dim dbConn As OleDb.OleDbConnection = DBHelper.GetConnection
        Dim reader As OleDb.OleDbDataReader
        Dim cmd As OleDb.OleDbCommand
        Dim CNr As Long = 0
        Try
            cmd = New OleDb.OleDbCommand("Select Max(cdbl(Nr)) As CNr From tbl_zabschlag", dbConn)
            dbConn.Open()
            reader = cmd.ExecuteReader
            While reader.Read
                ' Whichever IIf branch is chosen, the string "0" or the value read, is converted
                ' to Long on assignment.
                CNr = IIf(IsDBNull(reader("CNr")) = True, "0", reader("CNr"))
            End While
            dbConn.Close()
        Catch ex As Exception
            CNr = "0"
        End Try
        cmd = Nothing
        reader = Nothing
        Return CNr + 1
    End Function

    ''' <summary>
    ''' Returns Catname of category CatID, which is parsed with the invariant culture; null, no
    ''' match, an unparsable ID or a failing query give "".
    ''' </summary>
    Public Function GetCatNameFromID(ByVal CatID As String) As String
        Dim tmpName As String
        tmpName = ""
        Try
            Dim sSQL As String = "Select Catname From tbl_kategorien WHERE ID = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@ID", Double.Parse(CatID, System.Globalization.CultureInfo.InvariantCulture))
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpName = IIf(IsDBNull(reader.Item("Catname")), "", reader.Item("Catname"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpName = ""
        End Try
        Return tmpName
    End Function

    ''' <summary>
    ''' Returns ZAHLART_TYP of the payment method whose name is ZID, or "" when null, not found or
    ''' failing.
    ''' </summary>
    Public Function SetZahlungTyp(ByVal ZID As String) As String
        Dim tmpIDTyp As String
        tmpIDTyp = ""
        Try
            Dim sSQL As String = "SELECT * FROM TBL_ZAHLUNG WHERE ZMNAME = ?"
            Dim dbConn As System.Data.OleDb.OleDbConnection = DBHelper.GetConnection
            Dim cmd As New System.Data.OleDb.OleDbCommand(sSQL, dbConn)
            cmd.Parameters.AddWithValue("@ZMNAME", ZID)
            dbConn.Open()
            Dim reader As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
            While reader.Read
                tmpIDTyp = IIf(IsDBNull(reader.Item("ZAHLART_TYP")), "", reader.Item("ZAHLART_TYP"))
            End While
            dbConn.Close()
        Catch ex As Exception
            tmpIDTyp = ""
        End Try
        Return tmpIDTyp
    End Function

    ''' <summary>
    ''' Translates a TSE error code given as decimal text into its constant name; the comments carry
    ''' the hexadecimal form, e.g. "4096" is 0x1000. Matching is on exact text, so hexadecimal
    ''' input, spaces or leading zeros give "", as do unknown codes and "".
    ''' </summary>
    Public Function LoadErrDescr(errnr As String) As String

        If errnr = "" Then Return ""

        Select Case errnr
            Case "-1"
                ' WORM_ERROR_OTHER = -1
                Return "WORM_ERROR_OTHER"
            Case "0"
                ' WORM_ERROR_NOERROR = 0
                Return "WORM_ERROR_NOERROR"
            Case "1"
                ' WORM_ERROR_INVALID_PARAMETER = 1
                Return "WORM_ERROR_INVALID_PARAMETER"
            Case "2"
                ' WORM_ERROR_NO_WORM_CARD = 2
                Return "WORM_ERROR_NO_WORM_CARD"
            Case "3"
                ' WORM_ERROR_IO = 3
                Return "WORM_ERROR_IO"
            Case "4"
                ' WORM_ERROR_TIMEOUT = 4
                Return "WORM_ERROR_TIMEOUT"
            Case "5"
                ' WORM_ERROR_OUTOFMEM = 5
                Return "WORM_ERROR_OUTOFMEM"
            Case "6"
                ' WORM_ERROR_INVALID_RESPONSE = 6
                Return "WORM_ERROR_INVALID_RESPONSE"
            Case "7"
                ' WORM_ERROR_STORE_FULL_INTERNAL = 7
                Return "WORM_ERROR_STORE_FULL_INTERNAL"
            Case "8"
                ' WORM_ERROR_RESPONSE_MISSING = 8
                Return "WORM_ERROR_RESPONSE_MISSING"
            Case "9"
                ' WORM_ERROR_EXPORT_NOT_INITIALIZED = 9
                Return "WORM_ERROR_EXPORT_NOT_INITIALIZED"
            Case "10"
                ' WORM_ERROR_EXPORT_FAILED = 10
                Return "WORM_ERROR_EXPORT_FAILED"
            Case "11"
                ' WORM_ERROR_INCREMENTAL_EXPORT_INVALID_STATE = 11
                Return "WORM_ERROR_INCREMENTAL_EXPORT_INVALID_STATE"
            Case "12"
                ' WORM_ERROR_INCREMENTAL_EXPORT_NO_DATA = 12
                Return "WORM_ERROR_INCREMENTAL_EXPORT_NO_DATA"
            Case "13"
                ' WORM_ERROR_POWER_CYCLE_DETECTED = 13
                Return "WORM_ERROR_POWER_CYCLE_DETECTED"
            Case "14"
                ' WORM_ERROR_FIRMWARE_UPDATE_NOT_APPLIED = 14
                Return "WORM_ERROR_FIRMWARE_UPDATE_NOT_APPLIED"

                ' Error Card management 0x1000 = 4096
            Case "4096"
                ' WORM_ERROR_FROM_CARD_FIRST = 0x1000,
                Return "WORM_ERROR_FROM_CARD_FIRST"

                ' Errors from TSE-Firmware
            Case "4097"
                ' WORM_ERROR_UNKNOWN = 0x1001,
                Return "WORM_ERROR_UNKNOWN"
            Case "4098"
                ' Fehlermeldung, falls die Zeit der Karte nicht gesetzt ist.
                ' WORM_ERROR_NO_TIME_SET = 0x1002,
                Return "WORM_ERROR_NO_TIME_SET"
            Case "4100"
                ' Fehlermeldung, falls kein laufender Trans
                ' WORM_ERROR_NO_TRANSACTION_IN_PROGRESS = 0x1004,
                Return "WORM_ERROR_NO_TRANSACTION_IN_PROGRESS"
            Case "4101"
                ' Die Syntax des Kommandos ist ungültig (z.B. Feldlänge ungültig, Feldanzahl falsch, Datentyp falsch).
                ' WORM_ERROR_INVALID_CMD_SYNTAX = 0x1005,
                Return "WORM_ERROR_INVALID_CMD_SYNTAX"
            Case "4102"
                ' Es wurden zu wenig Daten geschickt.
                ' WORM_ERROR_NOT_ENOUGH_DATA_WRITTEN = 0x1006,
                Return "WORM_ERROR_NOT_ENOUGH_DATA_WRITTEN"
            Case "4103"
                ' Invalider Parameter innerhalb des Datenfeldes / der Daten
                ' WORM_ERROR_TSE_INVALID_PARAMETER = 0x1007,
                Return "WORM_ERROR_TSE_INVALID_PARAMETER"
            Case "4104"
                ' Die Transaktion wurde auf der TSE nicht gestartet (z.B. TSE-Reset/Power-Down).
                ' WORM_ERROR_TRANSACTION_NOT_STARTED = 0x1008,
                Return "WORM_ERROR_TRANSACTION_NOT_STARTED"
            Case "4105"
                ' Zu viele parallele Transaktionen auf der TSE offen.
                ' WORM_ERROR_MAX_PARALLEL_TRANSACTIONS = 0x1009,
                Return "WORM_ERROR_MAX_PARALLEL_TRANSACTIONS"
            Case "4106"
                ' Das TSE-Zertifikat ist abgelaufen.
                ' WORM_ERROR_CERTIFICATE_EXPIRED = 0x100A,
                Return "WORM_ERROR_CERTIFICATE_EXPIRED"
            Case "4108"
                ' Für die Transaktion existieren kein abschließendes Update ("Transaction Finish").
                ' WORM_ERROR_NO_LAST_TRANSACTION = 0x100C,
                Return "WORM_ERROR_NO_LAST_TRANSACTION"
            Case "4109"
                ' Das Kommando ist nicht erlaubt (Transaktion muss mindestens einmal updated werden).
                ' WORM_ERROR_CMD_NOT_ALLOWED = 0x100D,
                Return "WORM_ERROR_CMD_NOT_ALLOWED"
            Case "4110"
                ' Es wurde die maximale Anzahl an Signaturen für die Transaktion erreicht.
                ' WORM_ERROR_TRANSACTION_SIGNATURES_EXCEEDED = 0x100E,
                Return "WORM_ERROR_TRANSACTION_SIGNATURES_EXCEEDED"
            Case "4111"
                ' Client ist für diesen Kommando nicht authorisiert (Update/Finish einer anderen Transaktion).
                ' WORM_ERROR_NOT_AUTHORIZED = 0x100F,
                Return "WORM_ERROR_NOT_AUTHORIZED"
            Case "4112"
                ' Es sind bereits die maximale Anzahl an Registrierungen vorhanden.
                ' WORM_ERROR_MAX_REGISTERED_CLIENTS_REACHED = 0x1010,
                Return "WORM_ERROR_MAX_REGISTERED_CLIENTS_REACHED"
            Case "4113"
                'WORM_ERROR_CLIENT_NOT_REGISTERED = 0x1011,
                Return "WORM_ERROR_CLIENT_NOT_REGISTERED"
            Case "4114"
                'WORM_ERROR_EXPORT_UNACKNOWLEDGED_DATA = 0x1012,
                Return "WORM_ERROR_EXPORT_UNACKNOWLEDGED_DATA"
            Case "4115"
                'WORM_ERROR_CLIENT_HAS_UNFINISHED_TRANSACTIONS = 0x1013,
                Return "WORM_ERROR_CLIENT_HAS_UNFINISHED_TRANSACTIONS"
            Case "4116"
                'WORM_ERROR_TSE_HAS_UNFINISHED_TRANSACTIONS = 0x1014,
                Return "WORM_ERROR_TSE_HAS_UNFINISHED_TRANSACTIONS"
            Case "4117"
                'WORM_ERROR_TSE_NO_RESPONSE_TO_FETCH = 0x1015,
                Return "WORM_ERROR_TSE_NO_RESPONSE_TO_FETCH"
            Case "4118"
                'WORM_ERROR_NOT_ALLOWED_EXPORT_IN_PROGRESS = 0x1016,
                Return "WORM_ERROR_NOT_ALLOWED_EXPORT_IN_PROGRESS"
            Case "4119"
                'WORM_ERROR_STORE_FULL = 0x1017,
                Return "WORM_ERROR_STORE_FULL"

                ' Die TSE kann entweder erst initialisiert werden, falls auf der Smartcard keine Credentials vorhanden sind,
                ' oder es unterscheidet sich die vorhanden Smartcard von der, welche zuletzt verwendet wurde. (NUR HARDWARE-TSE)
            Case "4176"
                'WORM_ERROR_WRONG_STATE_NEEDS_PUK_CHANGE
                Return "WORM_ERROR_WRONG_STATE_NEEDS_PUK_CHANGE"

            Case "4177"
                'WORM_ERROR_WRONG_STATE_NEEDS_PIN_CHANGE
                Return "WORM_ERROR_WRONG_STATE_NEEDS_PIN_CHANGE"
            Case "4179"
                'WORM_ERROR_WRONG_STATE_NEEDS_ACTIVE_CTSS
                Return "WORM_ERROR_WRONG_STATE_NEEDS_ACTIVE_CTSS"
            Case "4180"
                'WORM_ERROR_WRONG_STATE_NEEDS_SELF_TEST
                Return "WORM_ERROR_WRONG_STATE_NEEDS_SELF_TEST"
            Case "4181"
                'WORM_ERROR_WRONG_STATE_NEEDS_SELF_TEST_PASSED
                Return "WORM_ERROR_WRONG_STATE_NEEDS_SELF_TEST_PASSED"
            Case "4193"
                'WORM_ERROR_FWU_INTEGRITY_FAILURE
                Return "WORM_ERROR_FWU_INTEGRITY_FAILURE"
            Case "4194"
                'WORM_ERROR_FWU_DECRYPTION_FAILURE
                Return "WORM_ERROR_FWU_DECRYPTION_FAILURE"
            Case "4196"
                'WORM_ERROR_FWU_WRONG_FORMAT
                Return "WORM_ERROR_FWU_WRONG_FORMAT"
            Case "4197"
                'WORM_ERROR_FWU_INTERNAL_ERROR
                Return "WORM_ERROR_FWU_INTERNAL_ERROR"
            Case "4199"
                'WORM_ERROR_FWU_DOWNGRADE_PROHIBITED, Es kann kein Downgrade der Firmware durchgeführt werden.
                Return "WORM_ERROR_FWU_DOWNGRADE_PROHIBITED"
            Case "4349"
                'WORM_ERROR_TSE_ALREADY_INITIALIZED = 0x10FD,
                Return "WORM_ERROR_TSE_ALREADY_INITIALIZED"
            Case "4350"
                'WORM_ERROR_TSE_DECOMMISSIONED = 0x10FE, Die Smartcard gehört nicht die aktuelle TSE, sondern wurde von einer anderen außer Betrieb genommen.
                Return "WORM_ERROR_TSE_DECOMMISSIONED"
            Case "4351"
                'WORM_ERROR_TSE_NOT_INITIALIZED = 0x10FF,
                Return "WORM_ERROR_TSE_NOT_INITIALIZED"
            Case "4352"
                'WORM_ERROR_AUTHENTICATION_FAILED = 0x1100, Signalisiert entweder einen fehlerhaften Versuch der Anmeldung an der Smartcard.
                Return "WORM_ERROR_AUTHENTICATION_FAILED"
            Case "4609"
                'WORM_ERROR_AUTHENTICATION_PIN_BLOCKED = 0x1201, Bei fehlgeschlagenen Login-Versuchen, werden die PIN bzw. PUK nach 3x Fehlschlag gesperrt.
                Return "WORM_ERROR_AUTHENTICATION_PIN_BLOCKED"
            Case "4610"
                'WORM_ERROR_AUTHENTICATION_USER_NOT_LOGGED_IN = 0x1202, invalid USER
                Return "WORM_ERROR_AUTHENTICATION_USER_NOT_LOGGED_IN"
            Case "4864"
                'WORM_ERROR_SELF_TEST_FAILED_FW = 0x1300,
                Return "WORM_ERROR_SELF_TEST_FAILED_FW"
            Case "4880"
                'WORM_ERROR_SELF_TEST_FAILED_CSP = 0x1310,
                Return "WORM_ERROR_SELF_TEST_FAILED_CSP"
            Case "4896"
                'WORM_ERROR_SELF_TEST_FAILED_RNG = 0x1320,
                Return "WORM_ERROR_SELF_TEST_FAILED_RNG"
            Case "5120"
                'WORM_ERROR_FWU_BASE_FW_ERROR = 0x1400,
                Return "WORM_ERROR_FWU_BASE_FW_ERROR"
            Case "5376"
                'WORM_ERROR_FWU_FWEXT_ERROR = 0x1500,
                Return "WORM_ERROR_FWU_FWEXT_ERROR"
            Case "5632"
                'WORM_ERROR_FWU_CSP_ERROR = 0x1600,
                Return "WORM_ERROR_FWU_CSP_ERROR"

                ' Errors due to the export function
            Case "8193"
                'WORM_ERROR_EXPORT_NONE_IN_PROGRESS = 0x2001, No Export in progress.
                Return "WORM_ERROR_EXPORT_NONE_IN_PROGRESS"
            Case "8194"
                'WORM_ERROR_EXPORT_RETRY = 0x2002,
                Return "WORM_ERROR_EXPORT_RETRY"
            Case "8195"
                'WORM_ERROR_EXPORT_NO_DATA_AVAILABLE = 0x2003,
                Return "WORM_ERROR_EXPORT_NO_DATA_AVAILABLE"

                ' Error for illegal commands
            Case "61440"
                'WORM_ERROR_CMD_NOT_FOUND = 0xF000,
                Return "WORM_ERROR_CMD_NOT_FOUND"

                'Errors for signature generation
            Case "65280"
                'WORM_ERROR_SIG_ERROR = 0xFF00, Signalisiert einen Fehler bei der Signaturberechnung. In diesem Fall muss die Send Prüfsumme mit gesendet werden.
                Return "WORM_ERROR_SIG_ERROR"
            Case "65535"
                'WORM_ERROR_FROM_CARD_LAST = 0xffff
                Return "WORM_ERROR_FROM_CARD_LAST"
            Case Else
                Return ""
        End Select
    End Function

End Module
