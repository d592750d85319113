' Stand-in for the accounting program's framework assemblies (the Mellaria.SAF.* namespaces), which
' are not to be had: only the types and members that the plug-in uses.

Namespace SAFTypeLibNET
    Public Enum SAFMsgBoxStyle
        AbortRetryIgnore = 2
        YesNo = 4
        Question = 32
        Exclamation = 48
        Information = 64
    End Enum

    ''' <summary>
    ''' Numbered as VB's MsgBoxResult, whose Retry (4) and Ignore (5) the plug-in's error handler reads.
    ''' </summary>
    Public Enum SAFMsgBoxResult
        Yes = 6
        No = 7
    End Enum

    Public Enum enuSAFNotifies
        NotifySetMax
        NotifyProgress
    End Enum

    Public Enum SAFRecordSetType
        SAFSnapShot
        SAFDynamicForward
        SAFStaticForward
    End Enum

    Public Enum SAFLanguageEnum
        saflangENG
        saflangEST
        saflangRUS
    End Enum

    Public Interface ISAFCallback
        Function MsgBox(ByVal ID As Integer, ByVal Message As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult
        Function Notify(ByVal ID As Integer, ByVal Notification As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean
    End Interface

    ''' <summary>
    ''' A set of records with a current one.
    ''' </summary>
    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        ReadOnly Property Filter As String
        Function Field(ByVal Name As String) As Object
        Sub FirstRec()
        Sub NextRec()
        ReadOnly Property EOF As Boolean
        ReadOnly Property Count As Integer
        Sub Requery(ByVal KeepPosition As Boolean, ByVal Arg2 As Boolean, ByVal Arg3 As Boolean)
    End Interface

    Public Interface ISAFConnect
        ReadOnly Property UserID As String
        Function GetOption(ByVal UserID As String, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Arg5 As Boolean) As Object
        Function GetUserOption(ByVal UserID As String, ByVal Section As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Arg5 As Boolean) As Object
        ReadOnly Property Parent As ISAFApplication
    End Interface

    Public Interface ISAFApplication
        ''' <summary>
        ''' ObjectType is a table, or a SELECT that runs as given.
        ''' </summary>
        Function InitObject(ByVal ObjectType As String, ByVal Arg2 As String, ByVal Filter As String, ByVal Arg4 As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject
    End Interface
End Namespace

Namespace SAFParamsTypeLib
    ''' <summary>
    ''' Values by name.
    ''' </summary>
    Public Interface ISAFParams
        Inherits IDictionary(Of String, Object)
    End Interface
End Namespace

Namespace SAFPluginNET
    ''' <summary>
    ''' What the accounting program calls on an import or export plug-in.
    ''' </summary>
    Public Interface ISAFImportExportNET
        WriteOnly Property Callback As SAFTypeLibNET.ISAFCallback
        Property Properties As SAFParamsTypeLib.ISAFParams
        Function ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object
        Function SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean
        Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object
        ReadOnly Property ImportFileMask As String
        Property IsNETPlugin As Boolean
        Property Mode As String
    End Interface
End Namespace

Public Module ServFunctions
    Private Class SAFParams
        Inherits Dictionary(Of String, Object)
        Implements SAFParamsTypeLib.ISAFParams
    End Class

    Public Function CreateParams() As SAFParamsTypeLib.ISAFParams
        Return New SAFParams()
    End Function

    Public Property ParamsValue(ByVal Params As SAFParamsTypeLib.ISAFParams, ByVal Name As String) As Object
        Get
            Dim Value As Object = Nothing
            Params.TryGetValue(Name, Value)
            Return Value
        End Get
        Set(ByVal Value As Object)
            Params(Name) = Value
        End Set
    End Property
End Module

Public Module VB6Helper
    ''' <summary>
    ''' VB6's Format for the styles the plug-in passes: dates ("YYYY-MM-DD", letters case-blind) and
    ''' numbers ("0.00", "###", ".").
    ''' </summary>
    Public Function Vb6Format(ByVal Expression As Object, ByVal Style As String) As String
        If Style.IndexOfAny("YyDd".ToCharArray()) >= 0 Then
            Return CDate(Expression).ToString(Style.ToLowerInvariant().Replace("m", "M"))
        End If
        ' VB6 keeps a decimal separator that no digit follows, where .NET drops it.
        Vb6Format = CDec(Expression).ToString(Style)
        If Style.EndsWith(".") Then Vb6Format &= Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator
    End Function
End Module
