' Loads the report named by the first argument, lists its parameters with their types, then fills
' them from Name=Value arguments and applies each /logon. It then writes the row count, runs each
' /export and /print in the order given, and opens a preview if asked. The report is disposed only
' on success. Any exception, including a missing first argument, writes its message to standard
' error and returns exit code 1.
Imports System.Globalization

''' <summary>
''' A caller of the library:
''' Example.exe REPORT [Name=Value]... [/logon:server,db,user,pass] [/export:FILE] [/print:PRINTER] [/preview] [/silent]
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Try
            Dim tools = DalneTra.CrystalLibTools.init("Example")
            ' This is set before loadreport because a report takes the silent mode in force when
            ' it is loaded.
            tools.SilentMode = args.Contains("/silent")
            Dim report = tools.loadreport(args(0))
            For Each name As String In report.Params
                Console.WriteLine(name & ": " & report.ParamType(name).ToString() & If(report.IsOptionalParam(name), ", optional", ""))
            Next
            ' The name ends at the first "=", so "A=b=c" gives name A and value "b=c".
            For Each arg In args.Skip(1).Where(Function(a) Not a.StartsWith("/") AndAlso a.Contains("="))
                Dim name = arg.Substring(0, arg.IndexOf("=")), value = arg.Substring(name.Length + 1)
                ' en_ParamType String, Number and Date, in that order.
                Dim type = {GetType(String), GetType(Double), GetType(Date)}(report.ParamType(name))
                ' An empty value passes Nothing. This clears an optional parameter and leaves a
                ' required one as it was.
                report.ParamValue(name) = If(value = "", Nothing, Convert.ChangeType(value, type, CultureInfo.InvariantCulture))
            Next
            For Each logon In args.Where(Function(a) a.StartsWith("/logon:")).Select(Function(a) a.Substring(7).Split(","c))
                ' Fewer than four comma-separated fields throw, and the run ends with exit code 1.
                ' Extra fields are ignored.
                report.setLogon(logon(0), logon(1), logon(2), logon(3))
            Next
            ' This throws while a required parameter has no value, so nothing is exported or
            ' printed.
            Console.WriteLine("Rows: " & report.getRowsCount())
            For Each arg In args
                If arg.StartsWith("/export:") Then report.ExportToFile(arg.Substring(8))
                If arg.StartsWith("/print:") Then Console.WriteLine("Printed: " & report.PrintTo(arg.Substring(7)))
            Next
            If args.Contains("/preview") Then report.Preview()
            report.Dispose()
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
