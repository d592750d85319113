' Exports the balance rows of a selected record as an XML file plus a tab-separated text copy,
' optionally merging in records from other XML files of the same kind found in a folder. The host
' sets Callback and Properties, may call SetOptions, and then calls ExportData. ExportData
' resolves the selection through SetFilter, derives both output paths through SetFileName and runs
' one grouped SQL query. It reduces each group to a single debit or credit row in a DataTable and
' then streams that table to both files. Check escapes database and file values for use in XML
' attributes. Option Compare Text makes the string comparisons with =, <> and Select Case below
' case-insensitive.
Option Compare Text

Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports System.Xml
Imports System.Text

''' <summary>
''' Export-only plugin: ImportData does nothing. The fields carry state between ExportData and its
''' helpers, because SetFilter and SetFileName read me_Selection, me_SAFObject and me_FileName
''' instead of taking parameters.
''' </summary>
Public Class RWBalanceExport
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through Callback. ExportData and its error handler use it for every message
    ''' box and progress notification, so it must be set before ExportData runs.
    ''' </summary>
    Dim me_Callback As ISAFCallback
    Dim me_Properties As ISAFParams
    Dim me_SAFObject As ISAFObject
    ''' <summary>
    ''' Untyped on purpose: SetFilter accepts an array of IDs, a single number, or a ready filter
    ''' string here.
    ''' </summary>
    Dim me_Selection
    ''' <summary>
    ''' The XML target path after SetFileName has ensured the .xml extension. mTextFileName is the
    ''' same path with .txt in its place.
    ''' </summary>
    Dim me_FileName As String
    Dim mTextFileName As String
    ''' <summary>
    ''' First holds the balance's row collection, used only to probe for a column. It is then
    ''' replaced by the grouped query result that drives the export loop.
    ''' </summary>
    Dim RowObject As ISAFObject
    Dim TempPath As String
    Dim TempFile As String
    Const TEMPFILECONST As String = "SAFXMLTemp"
    ''' <summary>
    ''' Filter text built by SetFilter and passed to InitObject to reopen the selected records.
    ''' </summary>
    Dim tmpFilter As String

    ''' <summary>
    ''' Chosen from the RWExportType user option. As a field it keeps its previous value, initially
    ''' eRWStandard, when the option matches neither case.
    ''' </summary>
    Private mRWType As RWTypes
    ''' <summary>
    ''' Folder whose .xml files are merged into the export in group mode.
    ''' </summary>
    Private mRWFolder As String

    Dim TickCount As Integer

    ''' <summary>
    ''' Write-only hook through which the host supplies the callback used for messages and progress.
    ''' </summary>
    Private WriteOnly Property Callback() As ISAFCallback Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            me_Callback = value
        End Set
    End Property

    ''' <summary>
    ''' Parameter bag created in Class_Initialize with FileMask, Mode and ErrResponse entries.
    ''' SetOptions rewrites FileMask.
    ''' </summary>
    Private Property Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Properties = me_Properties
        End Get
        Set(ByVal value As ISAFParams)
            me_Properties = value
        End Set
    End Property

    ''' <summary>
    ''' Reports its outcome only through me_Callback messages. Nothing in the body assigns the
    ''' return value, so callers receive Nothing.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim boolListedAccount, boolUPD, boolAD, boolTTD, boolRD, boolTxtExists As Boolean
        Dim strSrc, strResult, strTP As String
        Dim XMLDoc As XmlDocument
        Dim RootElem As XmlElement
        Dim i As Integer
        Dim R As DataRow
        Dim oDS As DataSet
        Dim oTab As DataTable
        Dim SumD, SumK As Decimal
        Dim resMsg As SAFMsgBoxResult
        Dim strTmp As String
        Dim selNode As XmlNode
        Dim tmpNode As XmlNode
        Dim reader As System.IO.StreamReader = Nothing
        Dim writer As System.IO.StreamWriter = Nothing
        Dim writer2 As System.IO.StreamWriter = Nothing
        Dim strBody As String = ""
        Dim tmpSAFObject As ISAFObject
        Dim rwProgressStep, rwNotifyMax As Integer
        Dim rwProgressSize As Double
        Dim tpCode, ttCode, aCode, rCode, desc, Konto, ValType, ValSum, rwUserRegNo, RegNumber, RowFilter, rwGroupText As String
        Dim selNode2 As XmlNode

        ' Unstructured error handling. The handler at ErrHandler lets the user retry, skip or
        ' abort, and the mode is switched to Resume Next and back several times below.
        On Error GoTo ErrHandler
        me_Selection = Selection
        me_FileName = FileName
        me_SAFObject = SAFObject
        ' SetFilter must run while me_SAFObject still holds the caller's object, because with no
        ' selection it copies that object's Filter.
        Call SetFilter()
        me_SAFObject = Nothing
        ' strTP decides which groups get a record. When the DealPartner option is empty, every
        ' group with unequal sums is written. Otherwise groups whose escaped partner value equals
        ' strTP are skipped.
        strTP = SAFObject.SAFConnect.GetOption(SAFObject.SAFConnect.UserID, "Owner", "DealPartner", "", False)
        ' Reopens the selected records as a forward-only set. Only the current record's ID and
        ' ENDDATE are used later.
        me_SAFObject = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, "", tmpFilter, "", SAFRecordSetType.SAFDynamicForward)
        On Error GoTo ErrHandler
        ' Without a backslash in FileName, the paths are left as they are and mTextFileName keeps
        ' its earlier value.
        Call SetFileName()

        'Check RWType
        rwGroupText = SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "Reports", "RWExportType", "RWStandard", False)
        ' The match is case-insensitive under Option Compare Text, so "rwgroup" also selects group
        ' mode.
        Select Case rwGroupText
            Case "RWStandard" : mRWType = RWTypes.eRWStandard
            Case "RWGroup" : mRWType = RWTypes.eRWGroup
        End Select

        ' Group mode checks the folder before any query runs, so a missing or empty folder path
        ' stops the export early.
        If (mRWType = RWTypes.eRWGroup) Then
            mRWFolder = SAFObject.SAFConnect.GetUserOption(SAFObject.SAFConnect.UserID, "Reports", "RWFolder", "", False)
            ' Resume Next keeps a failure in the existence check or the message from reaching
            ' ErrHandler. Directory.Exists returns False for an empty or invalid path.
            On Error Resume Next
            If Not (System.IO.Directory.Exists(mRWFolder)) Then
                me_Callback.MsgBox(1, SStr(safStrings.msg_FolderNotFound) + vbCrLf + mRWFolder, SAFMsgBoxStyle.Exclamation, "", "", 0)
                GoTo Done
            End If
            On Error GoTo ErrHandler
        End If

        ' Under Resume Next, a missing column in the probe below sets Err instead of jumping to
        ' ErrHandler.
        On Error Resume Next
        RowObject = me_SAFObject.Field("BPBALANCEROW")
        Call RowObject.FirstRec()

        'Temporary fix
        rwUserRegNo = RowObject.Field("GRCOMPANY.U_tehingupartner")
        ' RegNumber holds an SQL fragment at this point, not a number. It is TPA.Code alone when
        ' the probed column is missing, and otherwise TPA.Code falling back to TP.U_tehingupartner
        ' when that is null.
        If Err.Number <> 0 Then
            RegNumber = "TPA.Code"
        Else
            RegNumber = "isnull(TPA.Code,TP.U_tehingupartner)"
        End If
        RowObject = Nothing
        ' Predicate on the first six characters of the account code. It must list the same codes
        ' as the Select Case in the export loop, since both decide the same case. For these
        ' accounts the partner and TT columns are filled only when the R code is '01'. For other
        ' accounts they follow the REQGRCOMPANY and REQGBREGISTER1 flags.
        RowFilter = "left(BA.CODE,6) IN ('154000','155000','155100','155101','155106','155109','155300','155400','155405','155500','155600','155700','155900','155910','155920','156000','156200','156400','156500','156600','156900','156910','156920','157000','157010','157020','157090')"
        ' Groups the current balance's rows by the computed partner, TT code (first five
        ' characters), A code, R code and six-character account, summing base debit and credit
        ' amounts. The GROUP BY repeats each select expression in full. HAVING drops groups whose
        ' both sums are zero. For example, rows on accounts 1540001 and 1540002 with the same
        ' codes fall into one group with Code 154000. Results are ordered by that code.
        RowObject = SAFObject.SAFConnect.Parent.InitObject("SELECT " + _
                                                           "case when " & RowFilter & " then case when " +
                                                             "case when BA.REQGBREGISTER3='Y' then R.CODE else '' end " +
                                                             "='01' then " & RegNumber & " else '' end " +
                                                           "else " +
                                                             "case when BA.REQGRCOMPANY='Y' then " & RegNumber & " else '' end " +
                                                           "end as U_tehingupartner, " +
                                                           "case when  " & RowFilter & " then " +
                                                             "case when " +
                                                               "case when BA.REQGBREGISTER3='Y' then R.CODE else '' end" +
                                                               "='01' then left(TT.CODE,5) else '' end " +
                                                           "else " +
                                                             "case when BA.REQGBREGISTER1='Y' then left(TT.CODE,5) else '' end " +
                                                           "end as TTCODE, " + _
                                                           "case when BA.REQGBREGISTER2='Y' then A.CODE else '' end as ACODE, " + _
                                                           "case when BA.REQGBREGISTER3='Y' then R.CODE else '' end as RCODE, " + _
                                                           "left(BA.CODE,6) as Code, BA.REQGBREGISTER1, BA.REQGBREGISTER2, BA.REQGBREGISTER3, BA.REQGRCOMPANY, " + _
                                                           "SUM(BR.DEBITAMOUNTBASE) as DBA, SUM(BR.CREDITAMOUNTBASE) as KRA " + _
                                                           "FROM BPBALANCEROW BR " + _
                                                           "left join GRCOMPANY TP on BR.IDGRCOMPANY=TP.ID " + _
                                                           "left join GBREGISTER1 TT on BR.IDGBREGISTER1=TT.ID " + _
                                                           "left join GBREGISTER2 A on BR.IDGBREGISTER2=A.ID " + _
                                                           "left join GBREGISTER3 R on BR.IDGBREGISTER3=R.ID " + _
                                                           "left join GAREGISTER1 TPA on BR.IDGAREGISTER1=TPA.ID " + _
                                                           "left join BRACCOUNT BA on BR.IDBRACCOUNT=BA.ID " + _
                                                           "where BR.IDBPBALANCE=" + Convert.ToString(me_SAFObject.Field("ID")) + " " + _
                                                           "group by " + _
                                                           "case when " & RowFilter & " then case when " + _
                                                             "case when BA.REQGBREGISTER3='Y' then R.CODE else '' end" +
                                                             "='01' then " & RegNumber & " else '' end " +
                                                           "else " +
                                                             "case when BA.REQGRCOMPANY='Y' then " & RegNumber & " else '' end " +
                                                           "end, " +
                                                           "case when  " & RowFilter & " then " +
                                                             "case when " +
                                                               "case when BA.REQGBREGISTER3='Y' then R.CODE else '' end" +
                                                               "='01' then left(TT.CODE,5) else '' end " +
                                                           "else " +
                                                             "case when BA.REQGBREGISTER1='Y' then left(TT.CODE,5) else '' end " +
                                                           "end, " + _
                                                           "case when BA.REQGBREGISTER2='Y' then A.CODE else '' end, " + _
                                                           "case when BA.REQGBREGISTER3='Y' then R.CODE else '' end, " + _
                                                           "left(BA.CODE,6), BA.REQGBREGISTER1, BA.REQGBREGISTER2, BA.REQGBREGISTER3, BA.REQGRCOMPANY " + _
                                                           "Having SUM(BR.DEBITAMOUNTBASE)<>0 or SUM(BR.CREDITAMOUNTBASE)<>0 " + _
                                                           "Order by left(BA.CODE,6)", _
                                                           "", "", "", SAFRecordSetType.SAFStaticForward)
        ' A Nothing result is treated as a failed query and ends the export with a message.
        If RowObject Is Nothing Then
            me_Callback.MsgBox(1, SStr(safStrings.msg_SQLError), SAFMsgBoxStyle.Exclamation, "", "", 0)
            GoTo Done
        End If

        ' One table row per output record. TP, TT, A and R hold codes, Konto the six-character
        ' account, Val the positive amount and Type "D" or "K". Group-mode merging matches rows on
        ' the five string columns.
        oDS = New DataSet()
        oTab = New DataTable()
        oDS.Tables.Add(oTab)
        With oTab
            .Columns.Add("TP", GetType(String))
            .Columns.Add("TT", GetType(String))
            .Columns.Add("A", GetType(String))
            .Columns.Add("R", GetType(String))
            .Columns.Add("Val", GetType(Decimal))
            .Columns.Add("Konto", GetType(String))
            .Columns.Add("Type", GetType(String))
        End With
        On Error Resume Next
        If System.IO.File.Exists(mTextFileName) Then
            boolTxtExists = True
        End If

        ' Or evaluates both tests. A prompt appears if either output already exists, and answering
        ' No stops before anything is written.
        If System.IO.File.Exists(me_FileName) Or boolTxtExists Then
            resMsg = me_Callback.MsgBox(0, SStr(safStrings.msg_OverwriteFile), SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Question, "", "", 0)
            If resMsg = SAFMsgBoxResult.No Then GoTo Done
        End If
        On Error GoTo ErrHandler

        ' Count is used as a Boolean, so an empty result shows a message and stops.
        If RowObject.Count Then
            ' With 9 rows, each step is 100/10 = 10 percent. rwProgressStep starts at 2 and is
            ' raised before each notify, so the rows report 20 to 100 percent.
            rwProgressSize = 100 / (RowObject.Count + 1)
            ' Kept so the saving phase can subtract the row count and restart its percentage near
            ' the same starting point.
            rwNotifyMax = RowObject.Count
            rwProgressStep = 2
        Else
            me_Callback.MsgBox(0, SStr(safStrings.msg_DontExist), SAFMsgBoxStyle.Exclamation, "", "", 0)
            GoTo Done
        End If

        On Error Resume Next
        ' The maximum allows one unit for setup and, per row, one for reading and one for saving.
        ' Notify returning False is treated as a cancel and jumps to Done.
        If Not me_Callback.Notify(1, enuSAFNotifies.NotifySetMax, "", 2 * RowObject.Count + 1) Then GoTo Done
        If Not me_Callback.Notify(1, enuSAFNotifies.NotifyProgress, "", 1) Then GoTo Done
        With RowObject
            ' RowFilter is reused here for the owner company ID from the Owner/GRCompany option,
            ' which is needed only for the lookup below.
            RowFilter = CInt(.SAFConnect.GetOption(.SAFConnect.UserID, "Owner", "GRCompany", "", False))
            tmpSAFObject = .SAFConnect.Parent.InitObject("SELECT REGNO from GRCOMPANY WHERE ID=" + Convert.ToString(RowFilter), "", "", "", SAFRecordSetType.SAFSnapShot)
        End With
        ' RegNumber is reused again and now holds the owner company's escaped REGNO, cut to 100
        ' characters. An empty value stops the export before any file is opened.
        RegNumber = Check(tmpSAFObject.Field("REGNO"))
        If Len(RegNumber) > 100 Then
            RegNumber = Left(RegNumber, 100)
        End If
        If RegNumber = "" Then
            me_Callback.MsgBox(1, SStr(safStrings.msg_RegNo), SAFMsgBoxStyle.Exclamation, "", "", 0)
            GoTo Done
        End If

        ' The header is built as text rather than through XmlDocument. The year attribute comes
        ' from the balance's ENDDATE as four digits, and the creation date is today as YYYY-MM-DD.
        strResult = "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & vbCrLf & _
                    "<!DOCTYPE RWSaldoandmik SYSTEM ""saldoandmik_1.0.dtd"">" & vbCrLf & _
                    "<RWSaldoandmik aruandeaasta=""" & Vb6Format(me_SAFObject.Field("ENDDATE"), "YYYY") & """" & vbCrLf & _
                    Space(15) & "registrikood=""" & RegNumber & """" & vbCrLf & _
                    Space(15) & "loomiseKuupaev=""" & Vb6Format(Now(), "YYYY-MM-DD") & """>" & vbCrLf & _
                    "<Tabel>"
        With RowObject
            .FirstRec()
            ' From here on, errors in the loop go to ErrHandler again instead of being skipped by
            ' the earlier Resume Next.
            On Error GoTo ErrHandler
            Do Until .EOF
                ' Same account list as RowFilter in the query. Keep the two in sync.
                Select Case Convert.ToString(.Field("Code"))
                    Case "157090", "157020", "157010", "157000", "156920", "156910", "156900", "156600", "156500", "156400", "156200", "156000", "155920", "155910", "155900", "155700", "155600", "155500", "155405", "155400", "155300", "155109", "155106", "155101", "155100", "155000", "154000"
                        boolListedAccount = True
                    Case Else
                        boolListedAccount = False
                End Select
                ' A group with both sums nonzero is written once, as the difference on the larger
                ' side, so that each group has a single debit or credit record.
                If CType(.Field("DBA"), Decimal) > CType(.Field("KRA"), Decimal) Then
                    ' A row is created only for the first group, when strTP is empty, or when the
                    ' group's partner differs from strTP.
                    If strTP = "" OrElse (strTP <> "" AndAlso strTP <> Check(.Field("U_tehingupartner"))) Then
                        'Group changed or first row
                        R = oTab.NewRow()
                        oTab.Rows.Add(R)
                        ' An empty string marks a column not required for this account. "puudub"
                        ' marks a required but missing value. The writer omits only "puudub"
                        ' elements and still writes empty ones.
                        R("Type") = "D"
                        R("TP") = ""
                        R("TT") = ""
                        R("R") = ""
                        R("A") = ""
                        R("Konto") = Check(.Field("CODE"))
                        ' For listed accounts, the partner is required only when the R code is
                        ' '01', which the query fills only when REQGBREGISTER3 is 'Y'. For other
                        ' accounts the REQGRCOMPANY flag decides.
                        If boolListedAccount Then
                            If (Convert.ToString(.Field("RCODE")) = "01") Then
                                'Search for U_tehingupartner
                                desc = Check(.Field("U_tehingupartner"))
                                ' The first missing partner asks Yes/No. Yes sets boolUPD, so
                                ' later missing partners become "puudub" without asking, and No
                                ' abandons the whole export. TT, A and R follow the same pattern
                                ' with their own flags.
                                If desc = "" Then
                                    If Not boolUPD Then
                                        If me_Callback.MsgBox(0, "Konto nr:" +
                                                      Convert.ToString(.Field("CODE")) +
                                                      vbCrLf + SStr(safStrings.msg_UPDExist),
                                                      SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                            boolUPD = True
                                        Else
                                            GoTo Done
                                        End If
                                    End If
                                    desc = "puudub"
                                End If
                                R("TP") = desc
                            End If
                        Else
                            If Convert.ToString(.Field("REQGRCOMPANY")) = "Y" Then
                                'Search for U_tehingupartner
                                desc = Check(.Field("U_tehingupartner"))
                                If desc = "" Then
                                    If Not boolUPD Then
                                        If me_Callback.MsgBox(0, "Konto nr:" +
                                                      Convert.ToString(.Field("CODE")) +
                                                      vbCrLf + SStr(safStrings.msg_UPDExist),
                                                      SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                            boolUPD = True
                                        Else
                                            GoTo Done
                                        End If
                                    End If
                                    desc = "puudub"
                                End If
                                R("TP") = desc
                            End If
                        End If
                        ' TT follows the same rule as the partner: the R code '01' for listed
                        ' accounts, and the REQGBREGISTER1 flag for others.
                        If boolListedAccount Then
                            If (Convert.ToString(.Field("RCODE")) = "01") Then
                                'Search for TT 
                                desc = Check(.Field("TTCODE"))
                                If desc = "" Then
                                    If Not boolTTD Then
                                        If me_Callback.MsgBox(0, "Konto nr:" +
                                                      Convert.ToString(.Field("CODE")) +
                                                      vbCrLf + SStr(safStrings.msg_TTDExist),
                                                      SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                            boolTTD = True
                                        Else
                                            GoTo Done
                                        End If
                                    End If
                                    desc = "puudub"
                                End If
                                R("TT") = desc
                            End If
                        Else
                            If Convert.ToString(.Field("REQGBREGISTER1")) = "Y" Then
                                'Search for TT 
                                desc = Check(.Field("TTCODE"))
                                If desc = "" Then
                                    If Not boolTTD Then
                                        If me_Callback.MsgBox(0, "Konto nr:" +
                                                      Convert.ToString(.Field("CODE")) +
                                                      vbCrLf + SStr(safStrings.msg_TTDExist),
                                                      SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                            boolTTD = True
                                        Else
                                            GoTo Done
                                        End If
                                    End If
                                    desc = "puudub"
                                End If
                                R("TT") = desc
                            End If
                        End If
                        ' When the flag is not 'Y', the query yields an empty ACODE, so A stays
                        ' "".
                        If Convert.ToString(.Field("REQGBREGISTER2")) = "Y" Then
                            'Search for A
                            desc = Check(.Field("ACODE"))
                            If desc = "" Then
                                If Not boolAD Then
                                    If me_Callback.MsgBox(0, "Konto nr:" +
                                                  Convert.ToString(.Field("CODE")) +
                                                  vbCrLf + SStr(safStrings.msg_ADExist),
                                                  SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                        boolAD = True
                                    Else
                                        GoTo Done
                                    End If
                                End If
                                desc = "puudub"
                            End If
                            R("A") = desc
                        Else
                            desc = Check(.Field("ACODE"))
                            strBody += " <A val=""" + desc + """/>" + vbCrLf
                            R("A") = desc
                        End If
                        ' R is filled only when the account requires it; otherwise it keeps the
                        ' empty default.
                        If Convert.ToString(.Field("REQGBREGISTER3")) = "Y" Then
                            'Search for R 
                            desc = Check(.Field("RCODE"))
                            If desc = "" Then
                                If Not boolRD Then
                                    If me_Callback.MsgBox(0, "Konto nr:" +
                                                      Convert.ToString(.Field("CODE")) +
                                                      vbCrLf + SStr(safStrings.msg_RDExist),
                                                      SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                        boolRD = True
                                    Else
                                        GoTo Done
                                    End If
                                End If
                                desc = "puudub"
                            End If
                            R("R") = desc
                        End If

                        ' Val stores the positive difference. SumD totals the debit records for
                        ' the final balance check.
                        R("Val") = CType(.Field("DBA"), Decimal) - CType(.Field("KRA"), Decimal)
                        SumD += CType(R("Val"), Decimal)
                    End If
                ElseIf CType(.Field("KRA"), Decimal) > CType(.Field("DBA"), Decimal) Then
                    If strTP = "" Or (strTP <> "" And strTP <> Check(.Field("U_tehingupartner"))) Then
                        'Group changed or first row
                        R = oTab.NewRow()
                        oTab.Rows.Add(R)
                        R("Type") = "K"
                        R("TP") = ""
                        R("TT") = ""
                        R("R") = ""
                        R("A") = ""
                        R("Konto") = Check(.Field("CODE"))
                        ' Here the listed-account and flag conditions are joined in one test per
                        ' column: the column is required if its flag is 'Y', or if the R code is
                        ' '01' on a listed account.
                        If (Convert.ToString(.Field("REQGRCOMPANY")) = "Y") OrElse (Convert.ToString(.Field("RCODE")) = "01" AndAlso boolListedAccount) Then
                            'Search for U_tehingupartner
                            desc = Check(.Field("U_tehingupartner"))
                            If desc = "" Then
                                If Not boolUPD Then
                                    If me_Callback.MsgBox(0, "Konto nr:" +
                                                  Convert.ToString(.Field("CODE")) +
                                                  vbCrLf + SStr(safStrings.msg_UPDExist),
                                                  SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                        boolUPD = True
                                    Else
                                        GoTo Done
                                    End If
                                End If
                                desc = "puudub"
                            End If
                            R("TP") = desc
                        End If
                        If (Convert.ToString(.Field("REQGBREGISTER1")) = "Y" OrElse (Convert.ToString(.Field("RCODE")) = "01" AndAlso boolListedAccount)) Then
                            'Search for TT 
                            desc = Check(.Field("TTCODE"))
                            If desc = "" Then
                                If Not boolTTD Then
                                    If me_Callback.MsgBox(0, "Konto nr:" +
                                                  Convert.ToString(.Field("CODE")) +
                                                  vbCrLf + SStr(safStrings.msg_TTDExist),
                                                  SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                        boolTTD = True
                                    Else
                                        GoTo Done
                                    End If
                                End If
                                desc = "puudub"
                            End If
                            R("TT") = desc
                        End If
                        If Convert.ToString(.Field("REQGBREGISTER2")) = "Y" Then
                            'Search for A
                            desc = Check(.Field("ACODE"))
                            If desc = "" Then
                                If Not boolAD Then
                                    If me_Callback.MsgBox(0, "Konto nr:" +
                                                  Convert.ToString(.Field("CODE")) +
                                                  vbCrLf + SStr(safStrings.msg_ADExist),
                                                  SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                        boolAD = True
                                    Else
                                        GoTo Done
                                    End If
                                End If
                                desc = "puudub"
                            End If
                            R("A") = desc
                        Else
                            desc = Check(.Field("ACODE"))
                            R("A") = desc
                        End If
                        If Convert.ToString(.Field("REQGBREGISTER3")) = "Y" Then
                            'Search for R 
                            desc = Check(.Field("RCODE"))
                            If desc = "" Then
                                If Not boolRD Then
                                    If me_Callback.MsgBox(0, "Konto nr:" +
                                                  Convert.ToString(.Field("CODE")) +
                                                  vbCrLf + SStr(safStrings.msg_RDExist),
                                                  SAFMsgBoxStyle.YesNo Or SAFMsgBoxStyle.Exclamation, "", "", 0) = SAFMsgBoxResult.Yes Then
                                        boolRD = True
                                    Else
                                        GoTo Done
                                    End If
                                End If
                                desc = "puudub"
                            End If
                            R("R") = desc
                        End If
                        ' The credit amount is stored positive, and SumK totals it for comparison
                        ' with SumD.
                        R("Val") = CType(.Field("KRA"), Decimal) - CType(.Field("DBA"), Decimal)
                        SumK += CType(R("Val"), Decimal)
                    End If
                End If
                ' With 2 rows the step is 100/3, about 33.33, so the first row shows "67" after
                ' "###" rounding and the second "100".
                rwProgressStep += 1
                If Not (me_Callback.Notify(1, enuSAFNotifies.NotifyProgress,
                        SStr(safStrings.msg_Export) + Vb6Format(rwProgressSize * (rwProgressStep - 1), "###") + " %", Nothing)) Then GoTo Done
                ' Moves to the next group.
                Call .NextRec()
                .Requery(True, False, False)
            Loop
        End With

        ' Group mode adds records from other export files in the folder. Only top-level files are
        ' read, and the .xml test is case-insensitive.
        If mRWType = RWTypes.eRWGroup Then
            Dim foundRows As DataRow()

            Dim filelist As String() = System.IO.Directory.GetFiles(mRWFolder)
            For Each filePath As String In filelist
                If Right(filePath, 4) <> ".xml" Then
                    Continue For
                End If
                reader = New System.IO.StreamReader(filePath)
                strSrc = reader.ReadToEnd()
                reader.Close()
                'Check file type
                If Mid(strSrc, 46, 30) <> "<!DOCTYPE RWSaldoandmik SYSTEM" Then
                    strSrc = ""
                    reader.Close()
                    Continue For
                End If
                XMLDoc = New XmlDocument
                ' With no resolver, loading does not try to fetch the DTD named in the DOCTYPE.
                XMLDoc.XmlResolver = Nothing
                XMLDoc.LoadXml(strSrc)
                RootElem = XMLDoc.DocumentElement
                ' LoadXml drops whitespace-only text by default, so the root's first child is the
                ' table element and its children are the records.
                selNode = RootElem.FirstChild
                For Each tmpNode In selNode.ChildNodes
                    ' Elements missing from a record default to "puudub", the same marker the
                    ' writer omits. Konto, ValSum and ValType are not defaulted here but are
                    ' cleared after each record so values do not carry over.
                    tpCode = "puudub"
                    ttCode = "puudub"
                    rCode = "puudub"
                    aCode = "puudub"
                    selNode2 = tmpNode.SelectSingleNode("Konto")
                    If Not (selNode2 Is Nothing) Then
                        ' XmlDocument unescapes attribute values on load, so Check escapes them
                        ' again to match table values escaped from the database. For example,
                        ' "A&amp;B" in the file loads as "A&B" and becomes "A&amp;B" again.
                        Konto = Check(selNode2.Attributes.GetNamedItem("val").Value)
                    End If
                    selNode2 = tmpNode.SelectSingleNode("TP")
                    If Not (selNode2 Is Nothing) Then
                        tpCode = Check(selNode2.Attributes.GetNamedItem("val").Value)
                    End If
                    selNode2 = tmpNode.SelectSingleNode("TT")
                    If Not (selNode2 Is Nothing) Then
                        ttCode = Check(selNode2.Attributes.GetNamedItem("val").Value)
                    End If
                    selNode2 = tmpNode.SelectSingleNode("A")
                    If Not (selNode2 Is Nothing) Then
                        aCode = Check(selNode2.Attributes.GetNamedItem("val").Value)
                    End If
                    selNode2 = tmpNode.SelectSingleNode("R")
                    If Not (selNode2 Is Nothing) Then
                        rCode = Check(selNode2.Attributes.GetNamedItem("val").Value)
                    End If
                    selNode2 = tmpNode.SelectSingleNode("Sum")
                    If Not (selNode2 Is Nothing) Then
                        ValSum = selNode2.Attributes.GetNamedItem("val").Value
                        ValType = selNode2.Attributes.GetNamedItem("liik").Value
                    End If
                    With oTab
                        ' Single quotes are doubled so a code containing an apostrophe cannot
                        ' break the Select expression.
                        foundRows = .Select("Konto='" + Replace(Konto, "'", "''") +
                                  "' and TP='" + Replace(tpCode, "'", "''") +
                                  "' and TT='" + Replace(ttCode, "'", "''") +
                                  "' and A='" + Replace(aCode, "'", "''") +
                                  "' and R='" + Replace(rCode, "'", "''") + "'")
                        If foundRows.Length > 0 Then
                            R = foundRows(0)
                            ' A matching key with the opposite debit/credit type stops the whole
                            ' export. Otherwise the file amount is added to the existing row.
                            ' Merged amounts never touch SumD or SumK, so the final check covers
                            ' only this balance's own records.
                            If ValType <> CType(R("Type"), String) Then
                                me_Callback.MsgBox(1, SStr(safStrings.msg_DebitCreditError, Konto), SAFMsgBoxStyle.Exclamation, "", "", 0)
                                GoTo Done
                            Else
                                ' Both "," and "." are replaced by the text Vb6Format(0, ".")
                                ' yields, so "12,50" and "12.50" become the same string before
                                ' conversion.
                                R("Val") = CDec(Replace(Replace(ValSum, ",", Vb6Format(0, ".")), ".", Vb6Format(0, "."))) + CDec(R("Val"))
                            End If
                        Else
                            ' A key not yet in the table is appended with the file's type and
                            ' amount, after all query rows.
                            R = .NewRow()
                            R("Konto") = Konto
                            R("TT") = ttCode
                            R("TP") = tpCode
                            R("A") = aCode
                            R("R") = rCode
                            R("Val") = CDbl(Replace(Replace(ValSum, ",", Vb6Format(0, ".")), ".", Vb6Format(0, ".")))
                            R("Type") = ValType
                            .Rows.Add(R)
                        End If
                    End With
                    Konto = ""
                    rCode = ""
                    ttCode = ""
                    tpCode = ""
                    aCode = ""
                    ValSum = ""
                    ValType = ""
                Next
            Next
        End If

        strBody = strResult + vbCrLf

        ' Header of the tab-separated text copy. Each table row later becomes one line in the same
        ' column order.
        strTmp = "Konto" + vbTab _
            + "TP" + vbTab _
            + "TT" + vbTab _
            + "A" + vbTab _
            + "R" + vbTab _
            + "Liik" + vbTab _
            + "DSumma" + vbTab _
            + "KSumma"

        ' Both writers overwrite existing files, which the earlier prompt allowed.
        writer = New System.IO.StreamWriter(mTextFileName, False, System.Text.Encoding.Default)
        writer2 = New System.IO.StreamWriter(me_FileName, False, System.Text.Encoding.Default)

        writer.WriteLine(strTmp)
        writer2.Write(strBody)

        With oTab
            ' Rows are written in table order: query groups by account, then merged-only rows in
            ' file order.
            For Each R In .Rows
                With R
                    writer2.Write("<Kirje>" + vbCrLf + "<Konto val=""" + Convert.ToString(.Item("Konto")) + """/>" + vbCrLf)
                    If Convert.ToString(.Item("TP")) <> "puudub" Then writer2.Write("<TP val=""" + Convert.ToString(.Item("TP")) + """/>" + vbCrLf)
                    If Convert.ToString(.Item("TT")) <> "puudub" Then writer2.Write("<TT val=""" + Convert.ToString(.Item("TT")) + """/>" + vbCrLf)
                    If Convert.ToString(.Item("A")) <> "puudub" Then writer2.Write("<A val=""" + Convert.ToString(.Item("A")) + """/>" + vbCrLf)
                    If Convert.ToString(.Item("R")) <> "puudub" Then writer2.Write("<R val=""" + Convert.ToString(.Item("R")) + """/>" + vbCrLf)
                    ' Two decimals with any comma turned into a dot, so 1234.5 is always written
                    ' as "1234.50".
                    writer2.Write("<Sum liik=""" + Convert.ToString(.Item("Type")) + """ val=""" + Replace(Vb6Format(.Item("Val"), "0.00"), ",", ".") + """/>" + vbCrLf)
                    writer2.Write("</Kirje>" + vbCrLf)
                    ' The amount goes in DSumma for D records and KSumma otherwise, with "0" in
                    ' the other column. Val is printed with Convert.ToString, so unlike the XML it
                    ' has no fixed decimals.
                    writer.WriteLine(Convert.ToString(.Item("Konto")) + vbTab _
                   + Convert.ToString(.Item("TP")) + vbTab _
                   + Convert.ToString(.Item("TT")) + vbTab _
                   + Convert.ToString(.Item("A")) + vbTab _
                   + Convert.ToString(.Item("R")) + vbTab _
                   + Convert.ToString(.Item("Type")) + vbTab _
                   + If(Convert.ToString(.Item("Type")) = "D", Convert.ToString(.Item("Val")), "0") + vbTab _
                   + If(Convert.ToString(.Item("Type")) = "D", "0", Convert.ToString(.Item("Val"))))
                    ' With 9 query rows, rwProgressStep is 11 after the loop. The first saved row
                    ' makes it 12, and 10 × (12 − 9 − 1) shows 20%.
                    rwProgressStep += 1
                    If Not (me_Callback.Notify(1, enuSAFNotifies.NotifyProgress,
                            SStr(safStrings.msg_sav) + Vb6Format(rwProgressSize * (rwProgressStep - rwNotifyMax - 1), "###") + " %", Nothing)) Then GoTo Done
                End With
            Next
        End With
        ' Closes the table and root elements opened by the header.
        writer2.Write("</Tabel>" + vbCrLf + "</RWSaldoandmik>")
        If Not (me_Callback.Notify(1, enuSAFNotifies.NotifyProgress,
                        SStr(safStrings.msg_sav) + "100%", Nothing)) Then GoTo Done

        On Error GoTo ErrHandler
        writer.Close()
        writer2.Close()

        If Err.Number = 0 Then
            ' A debit total that differs from the credit total only adds a warning to the success
            ' message. For example, debits of 60 and 40 against one credit of 90 give 100 versus
            ' 90. The files are kept either way.
            If SumD <> SumK Then
                me_Callback.MsgBox(0, SStr(safStrings.msg_ExSuccess) + vbCrLf + SStr(safStrings.msg_DBAKRADifference), SAFMsgBoxStyle.Exclamation, "", "", 0)
            Else
                me_Callback.MsgBox(0, SStr(safStrings.msg_ExSuccess), SAFMsgBoxStyle.Information, "Exporting Result", "", 0)
            End If
        End If
' Reached on success, cancel, refusal or abort. Closing under Resume Next releases any open reader
' or writer, so a cancelled save leaves partly written files on disk.
Done:
        On Error Resume Next
        If IO.File.Exists(TempFile) Then IO.File.Delete(TempFile)
        If Not reader Is Nothing Then
            reader.Close()
            reader = Nothing
        End If
        If Not writer Is Nothing Then
            writer.Close()
            writer = Nothing
        End If
        If Not writer2 Is Nothing Then
            writer2.Close()
            writer2 = Nothing
        End If
        oTab = Nothing
        XMLDoc = Nothing
        RootElem = Nothing
        selNode = Nothing
        tmpNode = Nothing
        selNode2 = Nothing
        me_SAFObject = Nothing
        RowObject = Nothing
        Return ISAFImportExportNET_ExportData
' Under the standard message-box result numbering, 4 (Retry) re-runs the failing statement, 5
' (Ignore) continues after it, and anything else ends at the cleanup in Done.
ErrHandler:
        i = Err.Number
        Select Case me_Callback.MsgBox(0, Err.Description + " " + Convert.ToString(Err.Number), SAFMsgBoxStyle.AbortRetryIgnore Or SAFMsgBoxStyle.Exclamation, "", "", 0)
            Case 4 : Resume
            Case 5 : Resume Next
            Case Else : Resume Done
        End Select
    End Function
    ''' <summary>
    ''' Ignores Selection. When an object is given, it resets FileMask to the XML mask and returns
    ''' True. The object is not kept after the call.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        Dim SAFType As String = ""
        Dim FileMask As String = ""
        On Error GoTo ErrHandler
        me_SAFObject = SAFObject

        If me_SAFObject Is Nothing Then GoTo Done
        SAFType = me_SAFObject.SAFType
        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strXMLFileMask, FileMask, FileMask)
        ISAFImportExportNET_SetOptions = True
Done:
        me_SAFObject = Nothing
ErrHandler:
    End Function
    ''' <summary>
    ''' LoadSAFStrings runs first so that SStr can resolve the XML mask text when the parameter
    ''' defaults are set.
    ''' </summary>
    Private Sub Class_Initialize()
        LoadSAFStrings()
        me_Properties = CreateParams()
        ParamsValue(me_Properties, "FileMask") = SStr(safStrings.strXMLFileMask, "", "")
        ParamsValue(me_Properties, "Mode") = "Normal"
        ParamsValue(me_Properties, "ErrResponse") = "Ask"
    End Sub
    ''' <summary>
    ''' VB.NET raises no Class_Initialize event, so the constructor calls it explicitly.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub


    Private Sub Class_Terminate()
        me_Properties = Nothing
        me_SAFObject = Nothing
        RowObject = Nothing
    End Sub

    ''' <summary>
    ''' Busy-waits through 100,001 calls of longWaiting, each an empty loop of 101 steps.
    ''' </summary>
    Private Sub Waiting()
        Dim i As Integer
        For i = 0 To 100000
            longWaiting()
        Next
    End Sub

    Private Sub longWaiting()
        Dim i As Integer
        For i = 0 To 100
        Next
    End Sub

    Private Sub InitTempFile()
        TempPath = System.IO.Path.GetTempPath()
    End Sub

    ''' <summary>
    ''' An array {5,7,9} builds ",5,7,9", and Mid drops the first comma, giving "ID IN (5,7,9)". A
    ''' number 12, or the string "12", gives "ID=12". Any other value is used as the filter as it
    ''' is, and Nothing falls back to the current object's Filter. An empty array yields "ID IN ()".
    ''' </summary>
    Private Sub SetFilter()
        Dim i As Integer
        Dim strID As String = ""
        If Not IsNothing(me_Selection) Then
            'SET tmpFilter from me_Selection
            If IsArray(me_Selection) Then
                For i = LBound(me_Selection) To UBound(me_Selection)
                    strID += "," + Convert.ToString(me_Selection(i))
                Next
                tmpFilter = "ID IN (" + Mid(strID, 2) + ")"
            ElseIf IsNumeric(me_Selection) Then
                tmpFilter = "ID=" + Convert.ToString(me_Selection)
            Else
                tmpFilter = Convert.ToString(me_Selection)
            End If
        Else
            tmpFilter = me_SAFObject.Filter
        End If
    End Sub

    ''' <summary>
    ''' "C:\out\bal" becomes "C:\out\bal.xml" with text path "C:\out\bal.txt". "C:\out\bal.XML"
    ''' keeps its extension, because the test uppercases it. Names without a backslash are left
    ''' unchanged.
    ''' </summary>
    Private Sub SetFileName()
        If Trim(me_FileName) <> "" AndAlso InStr(me_FileName, "\") > 0 Then
            If UCase(Right(me_FileName, 4)) <> ".XML" Then
                me_FileName += ".xml"
            End If
            mTextFileName = Left(me_FileName, Len(me_FileName) - 4) + ".txt"
        End If
    End Sub

    ''' <summary>
    ''' Escapes values for double-quoted XML attributes. The ampersand goes first so the entities
    ''' added later are not escaped twice, and "A&lt;B" becomes "A&amp;lt;B". Only CRLF pairs become
    ''' spaces, and single quotes are left as they are.
    ''' </summary>
    Private Function Check(ByVal val) As String
        Dim strVal As String
        strVal = Convert.ToString(val)
        strVal = Replace(strVal, "&", "&amp;")
        strVal = Replace(strVal, "<", "&lt;")
        strVal = Replace(strVal, ">", "&gt;")
        strVal = Replace(strVal, """", "&quot;")
        strVal = Replace(strVal, vbCrLf, " ")
        Check = If(strVal, "")
    End Function

    ''' <summary>
    ''' No import is offered, and the method always returns Nothing.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ImportFileMask = ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements ISAFImportExportNET.Mode

    ''' <summary>
    ''' eRWStandard exports only the selected balance. eRWGroup also merges the records from the XML
    ''' files in mRWFolder.
    ''' </summary>
    Private Enum RWTypes
        eRWStandard = 0
        eRWGroup = 1
    End Enum
End Class
