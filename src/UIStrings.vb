' Holds the English, Estonian and Russian texts for this module's messages, dialog buttons and
' file mask, and formats them on request. LoadSAFStrings fills a shared table indexed by string ID
' and language, and must run before SStr, which reads that table for the language in saflang. SStr
' falls back to English when a text is missing and puts any arguments in place of "%s" markers.
Option Compare Text
Option Explicit On
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Friend Module UIStrings
    ''' <summary>
    ''' Chooses the column SStr reads; a value outside saflangENG to saflangRUS gives English text.
    ''' </summary>
    Public saflang As SAFLanguageEnum
    ''' <summary>
    ''' Members are numbered upward from zero, so each ID can be used directly as a row index in
    ''' strArray.
    ''' </summary>
    Public Enum safStrings As Integer
        str_First = 0
        strXMLFileMask
        strmboxAbort
        strmboxCancel
        strmboxHelp
        strmboxIgnore
        strmboxNo
        strmboxOK
        strmboxRetry
        strmboxYes
        strmboxReport
        strmboxDontDisplay
        strYes
        strNo
        'Report
        msg_ExSuccess
        msg_ExError
        msg_OverwriteFile
        msg_DontExist
        msg_RegNo
        msg_UPartner
        ''' <summary>
        ''' The explicit 20 is the value this member would get anyway, so the members after it keep
        ''' their sequential numbers.
        ''' </summary>
        msg_UPDExist = 20
        msg_TTDExist
        msg_ADExist
        msg_RDExist
        msg_DBAKRADifference
        msg_FolderNotFound
        msg_DebitCreditError
        msg_SQLError
        msg_Export
        msg_sav
        ''' <summary>
        ''' Marks the end of the list and sizes the table; it and str_First are rejected by SStr, so
        ''' new IDs must go before it.
        ''' </summary>
        str_Last
    End Enum

    Public Sub LoadSAFStrings()
        ' ReDim discards anything loaded before, so calling this again rebuilds the whole table.
        ReDim strArray(safStrings.str_Last, SAFLanguageEnum.saflangRUS)
        Call Map_Str(safStrings.strXMLFileMask, _
             "RW Data Exchange File (*%s.xml)|*%s.xml", "RW andmevahetusfail (*%s.xml)|*%s.xml")
        Call Map_Str(safStrings.strYes, "Yes", "Jah")
        Call Map_Str(safStrings.strNo, "No", "Ei")

        Call Map_Str(safStrings.msg_ExSuccess, "Data exported successfully", "Andmete eksport lõppes edukalt")
        Call Map_Str(safStrings.msg_ExError, "Export error - aborted. XML file can be already opened.", "Viga ekspordil - katkestatud. XML fail võib olla juba avatud.")
        Call Map_Str(safStrings.msg_OverwriteFile, "XML and/or TXT file(s) already exist. Overwrite?", "XML ja/või TXT fail(id) on juba olemas, kas kirjutada üle?")
        Call Map_Str(safStrings.msg_DontExist, "Report has no data.", "Andmed puuduvad.")
        Call Map_Str(safStrings.msg_RegNo, "Register code is missing.", "Asutuse registrikood puudub.")
        Call Map_Str(safStrings.msg_UPartner, """U_tehingupartner"" field does'nt exist in database.", "Andmebaasis ei leidu ""U_tehingupartner"" välja.")
        Call Map_Str(safStrings.msg_ADExist, "Source code is missing. Continue?", "Allika kood puudub. Kas jätkata?")
        Call Map_Str(safStrings.msg_RDExist, "Cashflow code is missing. Continue?", "Rahavoo kood puudub. Kas jätkata?")
        Call Map_Str(safStrings.msg_TTDExist, "Activity code is missing. Continue?", "Tegevusala kood puudub. Kas jätkata?")
        Call Map_Str(safStrings.msg_UPDExist, "Partner code is missing. Continue?", "Tehingupartneri kood puudub. Kas jätkata?")
        Call Map_Str(safStrings.msg_DBAKRADifference, "Debit and credit total amounts are not equal.", "Deebeti ja kreediti kogusummad ei ole võrdsed.")
        Call Map_Str(safStrings.msg_FolderNotFound, "RW data folder not found", "RW andmete kaust on vale")
        Call Map_Str(safStrings.msg_DebitCreditError, "Accounts conflict. Account:%s", "Vastuolu kontode kirjeldamises. Konto:'%s'")
        Call Map_Str(safStrings.msg_SQLError, "SQL query error", "SQL päringu viga")
        Call Map_Str(safStrings.msg_Export, "Exporting data... ", "Andmete eksportimine...")
        Call Map_Str(safStrings.msg_sav, "Saving data file...", "Andmete faili salvestamine...")

        Call Map_Str(safStrings.strmboxOK, "&OK", "&OK")
        Call Map_Str(safStrings.strmboxAbort, "&Abort", "K&atkesta")
        Call Map_Str(safStrings.strmboxCancel, "&Cancel", "Ka&tkesta")
        Call Map_Str(safStrings.strmboxIgnore, "&Ignore", "&Ignoreeri")
        Call Map_Str(safStrings.strmboxHelp, "&Help", "A&bi")
        Call Map_Str(safStrings.strmboxNo, "&No", "&Ei")
        Call Map_Str(safStrings.strmboxRetry, "&Retry", "P&roovi veel")
        Call Map_Str(safStrings.strmboxYes, "&Yes", "&Jah")
        Call Map_Str(safStrings.strmboxReport, "Re&port...", "Re&port...")
        Call Map_Str(safStrings.strmboxDontDisplay, "&Don't display this dialog", "Ära seda dialoogi enam &näita")
    End Sub

    ''' <summary>
    ''' Rows are safStrings IDs and columns are language values; it stays Nothing until
    ''' LoadSAFStrings runs.
    ''' </summary>
    Dim strArray(,) As String

    Public Function SStr(ByVal sID As safStrings, ByVal ParamArray Params() As Object) As String
        Dim LCmsg As String, LParts() As String, i As Integer, j As Integer
        LCmsg = ""
        ' Any ID outside the open range str_First to str_Last returns an empty string.
        If sID > safStrings.str_First And sID < safStrings.str_Last Then
            If saflang >= SAFLanguageEnum.saflangENG And saflang <= SAFLanguageEnum.saflangRUS Then
                LCmsg = strArray(sID, saflang)
            End If
            ' Covers both an unsupported language and an empty cell for the chosen one.
            If Len(LCmsg) = 0 Then LCmsg = strArray(sID, SAFLanguageEnum.saflangENG)
            ' With no arguments the text is returned unchanged, including any literal "%s".
            If UBound(Params) >= 0 Then
                ' Example: "Account:%s" with "1000" splits into "Account:" and "", so the loop
                ' gives "Account:1000". The file mask has two markers, so one argument "x" gives
                ' "RW Data Exchange File (*x.xml)|*.xml": the unused marker drops out.
                LParts = Split(LCmsg, "%s", , vbTextCompare)
                LCmsg = ""
                j = UBound(Params)
                ' Loops up to the longer of the two lists, so extra arguments are added at the
                ' end.
                If UBound(LParts) > j Then j = UBound(LParts)
                For i = 0 To j
                    If i <= UBound(LParts) Then LCmsg = LCmsg & LParts(i)
                    If i <= UBound(Params) Then LCmsg = LCmsg & Convert.ToString(Params(i))
                Next i
            End If
        Else
            LCmsg = ""
        End If
        Return LCmsg
    End Function

    ''' <summary>
    ''' An omitted or empty Estonian or Russian text is stored as the English one, so every language
    ''' cell for a mapped ID holds text. No Russian texts are given, so Russian always shows
    ''' English.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, _
                        Optional ByRef s_Rus As String = "")
        strArray(sID, SAFLanguageEnum.saflangENG) = s_Eng
        strArray(sID, SAFLanguageEnum.saflangEST) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.saflangRUS) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module
