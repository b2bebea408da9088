' Declares the contract a calling program uses. The tools carry a silent mode and open report
' files. Each opened report lists and sets its parameters, redirects its database logons, counts
' its rows, and previews, prints or exports itself. ReplaceConType and the connection mode decide
' which connections a logon rewrites.
Namespace Global.IXVINOR_CrystalInterface

    ''' <summary>
    ''' What a calling program sees of the library: CrystalLibTools implements it, and each report
    ''' that loadreport opens is an ICrystalReport.
    ''' </summary>
    Public Interface ICrystalDefinition

        Property SilentMode() As Boolean
        Function RuntimeCrystalReportVersion() As String
        Function loadreport(ByVal pfileName As String) As ICrystalReport

        Interface ICrystalReport

            ''' <summary>
            ''' The order matters: Program indexes its array of .NET types by this value.
            ''' </summary>
            Enum en_ParamType
                [String]
                Number
                [Date]
            End Enum

            Enum en_ModeCnx
                Normal
                Transaction
            End Enum

            Enum en_ReplaceConType
                None
                OnlyTransaction
                ExcludeTransaction
            End Enum

            Sub load(ByVal pfileName As String)
            ''' <summary>
            ''' Nothing clears only an optional parameter. A subreport's parameter is also reached
            ''' by name.
            ''' </summary>
            WriteOnly Property ParamValue(ByVal ParamName As String) As Object
            ReadOnly Property IsOptionalParam(ByVal ParamName As String) As Boolean
            ReadOnly Property Params() As Collection
            ReadOnly Property ParamType(ByVal ParamName As String) As en_ParamType
            Sub Preview()
            ''' <summary>
            ''' Returns False for a report that has no rows to print.
            ''' </summary>
            Function PrintTo(ByVal pPrinterName As String, Optional ByVal pWithconfirmation As Boolean = False, Optional ByVal pNbCopy As Integer = 1) As Boolean
            Sub ExportToFile(ByVal pExportFileName As String)
            ''' <summary>
            ''' Empty arguments keep the current values. Normal mode turns integrated security off.
            ''' </summary>
            Sub setLogon(ByVal Server As String, ByVal Db As String, ByVal Login As String, ByVal pass As String, Optional ByVal pMode As en_ModeCnx = en_ModeCnx.Normal)
            Sub setTrustedLogon(ByVal Server As String, ByVal Db As String, Optional ByVal IntegratedSecurity As Boolean = True)
            Function getRowsCount() As Integer
            Sub Dispose()
            Property ReplaceConType() As en_ReplaceConType

        End Interface

    End Interface

End Namespace
